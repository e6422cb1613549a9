' Reads sales-agent records for receivables, either from the cxc_Agentes table or from a Vendedor
' table joined to Moneda whose columns are renamed to match. The key lookups filter by the company
' and ID already set on Col, place the result table in _Data and copy its first row into Col
' through Record_Load. The list methods fill _Data for browsing and then call Initialize on Col
' instead of loading it. Every query method reports its outcome through the Boolean result plus
' the inherited _MsgError and _Eof fields.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCXCAgente
    Inherits TManagerTable

    ''' <summary>
    ''' Holds both the key that the lookups read (Empresa, ID) and the values that Record_Load
    ''' writes back.
    ''' </summary>
    Dim _Cols As TRegAgente
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegAgente
    End Sub

    ''' <summary>
    ''' Replacing this record also replaces the key that the next ListKey or ListKey_SAP call
    ''' filters on.
    ''' </summary>
    Public Property Col As TRegAgente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAgente)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
    End Function

    Public Overrides Function Modify() As Boolean
    End Function

    Public Overrides Function Remove() As Boolean
    End Function

    ''' <summary>
    ''' Returns True only when the query opens and yields at least one row. With no rows it sets
    ''' _Eof, stores "No hay datos" and calls Initialize on Col. An open failure or exception is
    ''' logged through Save_Msg and copied into _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Q_Agente As New TQuery(_Transaccion.Conexion)

            Q_Agente.Selected(New TField("A", "Empresa"))
            Q_Agente.Selected(New TField("A", "ID"))
            Q_Agente.Selected(New TField("A", "Tipo"))
            Q_Agente.Selected(New TField("A", "Codigo"))
            Q_Agente.Selected(New TField("A", "Nombre1"))
            Q_Agente.Selected(New TField("A", "Apellido1"))
            Q_Agente.Selected(New TField("A", "Apellido2"))
            Q_Agente.Selected(New TField("A", "Nombre"))
            Q_Agente.Selected(New TField("A", "Comision_Venta"))
            Q_Agente.Selected(New TField("A", "Comision_Cobro"))
            Q_Agente.Selected(New TField("A", "Moneda"))
            Q_Agente.Selected(New TField("A", "Comentario"))
            Q_Agente.Selected(New TField("A", "PasaFacturas"))
            Q_Agente.Selected(New TField("A", "Fecha_Actualizacion"))

            Q_Agente.From(New TFrom("cxc_Agentes", "A", True))

            Q_Agente.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Q_Agente.Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TValue(_Cols.ID))

            If Q_Agente.Open Then
                If Q_Agente.RowCount > 0 Then
                    _Eof = False
                    ' Clears before adding the table, so that Record_Load reads Tables(0) from
                    ' this query.
                    Me.Clear()
                    _Data.Tables.Add(Q_Agente.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q_Agente.MSG_Error, "ListKey")

                _MsgError = Q_Agente.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same contract as ListKey but reads the Vendedor table, aliasing each column to
    ''' the name Record_Load expects. Constants fill the columns that table lacks: Tipo 3, both
    ''' commissions 0, an empty comment and PasaFacturas 1.
    ''' </summary>
    Function ListKey_SAP() As Boolean

        Try
            Dim Q_Agente As New TQuery(_Transaccion.Conexion)

            Q_Agente.Selected(New TField("A", "Cadena_id", "Empresa"))
            Q_Agente.Selected(New TField("A", "Vendedor_Id", "ID"))
            Q_Agente.Selected(New TValue("3", "Tipo"))
            Q_Agente.Selected(New TField("A", "Codigo_Interfaz", "Codigo"))
            Q_Agente.Selected(New TField("A", "Vendedor_Nombre", "Nombre1"))
            Q_Agente.Selected(New TField("A", "Vendedor_Apellido1", "Apellido1"))
            Q_Agente.Selected(New TField("A", "Vendedor_Apellido2", "Apellido2"))
            Q_Agente.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
            Q_Agente.Selected(New TValue("0", "Comision_Venta"))
            Q_Agente.Selected(New TValue("0", "Comision_Cobro"))
            Q_Agente.Selected(New TField("B", "Moneda_id", "Moneda"))
            Q_Agente.Selected(New TValue("", "Comentario"))
            Q_Agente.Selected(New TValue(1, "PasaFacturas"))
            Q_Agente.Selected(New TField("A", "Vendedor_Fec_Actualizacion", "Fecha_Actualizacion"))

            Q_Agente.From(New TFrom("Vendedor", "A", True))
            ' The two sources are joined by the Emp_id condition in the WHERE clause below, not by
            ' an explicit join.
            Q_Agente.From(New TFrom("Moneda", "B", True))

            Q_Agente.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Q_Agente.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ID))

            Q_Agente.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            ' Only currency rows with Moneda_Local = 1 join. If several such rows share an Emp_id,
            ' the agent repeats and Record_Load keeps only the first row.
            Q_Agente.Where(New TField("B", "Moneda_Local"), OperadoresFiltros.Igual, New TValue(1))

            If Q_Agente.Open Then
                If Q_Agente.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Q_Agente.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                ' Logged under the "ListKey" label, so messages from both lookups look alike in
                ' the log.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q_Agente.MSG_Error, "ListKey")

                _MsgError = Q_Agente.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")

            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True whenever the query opens, even with zero rows; callers must test _Eof for
    ''' emptiness. ID is exposed as ID_Interno and Codigo as Id, so the Id column holds the code,
    ''' not the numeric key.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Q_Agente As New TQuery(_Transaccion.Conexion)

            Q_Agente.Selected(New TField("A", "Empresa"))
            Q_Agente.Selected(New TField("A", "ID", "ID_Interno"))
            Q_Agente.Selected(New TField("A", "Codigo", "Id"))
            Q_Agente.Selected(New TField("A", "Nombre"))

            Q_Agente.From(New TFrom("cxc_Agentes", "A", True))
            Q_Agente.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Valor Then
                ' The field text is passed as a raw expression, so the search text is matched
                ' against the name concatenated with the code. For example, a Nombre of "Ana" with
                ' Codigo "A01" is compared as "AnaA01".
                Q_Agente.Where(New TField("A", "Nombre + A.Codigo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Q_Agente.Open Then
                _Eof = Q_Agente.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Q_Agente.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, because these rows use column names that differ
                ' from what Record_Load reads.
                _Cols.Initialize()

                Return True
            Else
                _MsgError = Q_Agente.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors List over the Vendedor table. The filter concatenates the name with Vendedor_Id
    ''' converted to varchar, while the Id column shows Codigo_Interfaz, so the searchable number
    ''' differs from the displayed Id.
    ''' </summary>
    Function List_SAP(Param As ParamFilter) As Boolean
        Try
            Dim Q_Agente As New TQuery(_Transaccion.Conexion)

            Q_Agente.Selected(New TField("A", "Cadena_id", "Empresa"))
            Q_Agente.Selected(New TField("A", "Vendedor_Id", "Id_Interno"))
            Q_Agente.Selected(New TField("A", "Codigo_Interfaz", "Id"))
            Q_Agente.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))

            Q_Agente.From(New TFrom("Vendedor", "A", True))
            Q_Agente.Where(New TField("A", "Cadena_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Valor Then
                ' The convert is needed because adding a numeric column to a string would
                ' otherwise be treated as arithmetic and fail.
                Q_Agente.Where(New TField("A", "Vendedor_Nombre_Completo + convert(varchar,A.Vendedor_Id)"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Q_Agente.Open Then
                _Eof = Q_Agente.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(Q_Agente.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                _MsgError = Q_Agente.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only row 0 of the first table, so column names must match the aliases set in both key
    ''' lookups. CLng, CStr, CBool and CDate throw on DBNull; inside ListKey the catch turns that
    ''' into False with the exception message. The commission values pass through CBool, so any
    ''' nonzero amount becomes True.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        Dim Row As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Empresa = CLng(Row("Empresa"))
        _Cols.ID = CLng(Row("ID"))
        _Cols.Tipo = CLng(Row("Tipo"))
        _Cols.Codigo = CStr(Row("Codigo"))
        _Cols.Nombre1 = CStr(Row("Nombre1"))
        _Cols.Apellido1 = CStr(Row("Apellido1"))
        _Cols.Apellido2 = CStr(Row("Apellido2"))
        _Cols.Nombre = CStr(Row("Nombre"))
        _Cols.Venta = CBool(Row("Comision_Venta"))
        _Cols.Cobro = CBool(Row("Comision_Cobro"))
        _Cols.Moneda = CLng(Row("Moneda"))
        _Cols.Comentario = CStr(Row("Comentario"))
        _Cols.PasaFacturas = CBool(Row("PasaFacturas"))
        _Cols.Actualizacion = CDate(Row("Fecha_Actualizacion"))

        Row = Nothing

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Yields the constant 1 whatever rows exist.
        Return 1
    End Function

End Class
