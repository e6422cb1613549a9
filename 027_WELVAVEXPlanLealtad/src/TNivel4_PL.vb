' Maps the Nivel4 table, the fourth level of a hierarchy keyed by company and three parent level
' ids, to insert, update, delete and read operations built with the data access layer's query
' types. Each write and ListKey takes its key values from the shared _Cols record, so a caller
' fills Col first and then calls Insert, Modify, Remove or ListKey. ListKey loads one matching row
' into the inherited _Data set and copies it back into _Cols through Record_Load. List fills _Data
' with a filtered grid ordered by name, and Lista returns the same kind of rows as a list of
' records. Each public method catches its failures, logs them through Save_Msg, stores the text in
' _MsgError and returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Namespace WELVAVEX.PlanLealtad
Public Class TNivel4_PL
    Inherits TManagerTable

    ''' <summary>
    ''' The current record serves as both input and output: its key fields become the WHERE values
    ''' of every query, and ListKey's Record_Load overwrites it with the row it finds. Assigning Col
    ''' replaces the whole object, so later calls read the new one.
    ''' </summary>
    Private _Cols As New TRegNivel4_PL

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegNivel4_PL
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegNivel4_PL)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The new Nivel4_id is computed and written into _Cols before the insert runs, so the caller
    ''' can read it from Col afterwards. The field keeps that value even when Execute fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim consulta As New TInsert(_Transaccion.Conexion)

            consulta.Table = "Nivel4"

            ' The id is the highest existing Nivel4_id under the same company and Nivel1 to Nivel3
            ' parents, plus one. With ids 1, 2 and 5 under that parent the new row gets 6, and
            ' under an empty parent it gets 1. A failed lookup throws, and the Catch below turns
            ' that into False.
            _Cols.Nivel4_id = GetNext_Identity()

            consulta.Into("Emp_id", New TValue(_Cols.Emp_id))
            consulta.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            consulta.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            consulta.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            consulta.Into("Nivel4_id", New TValue(_Cols.Nivel4_id))
            consulta.Into("Nivel4_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp takes the local clock value at the time of the call. Modify
            ' sets it the same way.
            consulta.Into("Nivel4_Fec_Actualizacion", New TValue(Now))

            If consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, consulta.MSG_Error, "Insert")
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the timestamp change. All five key columns act as filters, so editing a
    ''' key in _Cols points the update at a different row instead of moving this one.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim consulta As New TUpdate(_Transaccion.Conexion)

            consulta.Table = "Nivel4"

            consulta.SetValue("Nivel4_Nombre", New TValue(_Cols.Nombre))
            consulta.SetValue("Nivel4_Fec_Actualizacion", New TValue(Now))

            consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            consulta.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))

            If consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, consulta.MSG_Error, "Modify")
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter uses the full five-part key, so the delete matches only the row with exactly the
    ''' key held in _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim consulta As New TDelete(_Transaccion.Conexion)
            consulta.Table = "Nivel4"

            consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            consulta.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))

            If consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, consulta.MSG_Error, "Remove")
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks up a single row by the full key held in _Cols. If a row is found, it loads that row
    ''' into _Cols along with the level titles. If none is found, it sets _Eof, leaves a message and
    ''' calls Initialize on _Cols, which discards the key values the caller had set.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim consulta As New TQuery(_Transaccion.Conexion)

            consulta.Selected(New TField("A", "Emp_id"))
            consulta.Selected(New TField("A", "Nivel1_id"))
            consulta.Selected(New TField("A", "Nivel2_id"))
            consulta.Selected(New TField("A", "Nivel3_id"))
            consulta.Selected(New TField("A", "Nivel4_id"))
            consulta.Selected(New TField("A", "Nivel4_Nombre"))

            consulta.From(New TFrom("Nivel4", "A", True))

            consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            consulta.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))


            If consulta.Open Then

                If consulta.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so this query's result must be the
                    ' first table in _Data when Record_Load runs. That is why Clear comes before
                    ' the Add.
                    Clear()

                    _Data.Tables.Add(consulta.Data)
                    Record_Load()
                    ' The titles are filled only after Record_Load, because Record_Load begins by
                    ' calling Initialize on _Cols.
                    CargarTitulos()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, consulta.MSG_Error, "ListKey")
                _MsgError = consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name column's caption comes from the configured level name and falls back to "Nivel4"
    ''' when the parameters fail to load. A TipoFiltro of Nombre adds a Parecido match on the name
    ''' and Id adds an exact id match. Any other value lists every row under the given company and
    ''' parent levels.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Param_tx As New TParametrosGeneral(_Transaccion.Conexion)
            Dim Nivel4_tx As String
            If Param_tx.Load() Then
                Nivel4_tx = Param_tx.Param.Nivel4_Name
            Else
                Nivel4_tx = "Nivel4"
            End If

            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Nivel4_id", "Id"))
            Consulta.Selected(New TField("A", "Nivel4_Nombre", Nivel4_tx))

            Consulta.From(New TFrom("Nivel4", "A", True))

            Consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            Consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel3))

            If Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Nivel4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Consulta.Where(New TField("A", "Nivel4_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Consulta.OrdenBy(New TField("A", "Nivel4_Nombre"), TipoOrden.Ascendente)


            If Consulta.Open Then

                ' An empty result still returns True. Callers tell it apart from a failed query by
                ' checking _Eof, while _MsgError is set only on failure.
                _Eof = Consulta.RowCount <= 0

                Clear()

                _Data.Tables.Add(Consulta.Data)

                _MsgError = ""
                ' _Cols is reset so that no record from an earlier ListKey stays loaded next to a
                ' list that may not contain it.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Consulta.MSG_Error, "List")
                _MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same filters as List but returns typed records instead of filling _Data. The
    ''' aliases are fixed here because the loop reads the columns by those names. The method returns
    ''' an empty list when nothing matches and Nothing when the query fails to open or an exception
    ''' occurs. Emp_id is not selected, so it stays at its default in each returned record.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegNivel4_PL)
        Try
            Dim Param_tx As New TParametrosGeneral(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegNivel4_PL)
            Dim Nivel4_tx As String
            If Param_tx.Load() Then
                Nivel4_tx = Param_tx.Param.Nivel4_Name
            Else
                Nivel4_tx = "Nivel4"
            End If

            Dim Consulta As New TQuery(_Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Nivel4_id", "Id"))
            Consulta.Selected(New TField("A", "Nivel4_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Nivel1_id", "Nivel1"))
            Consulta.Selected(New TField("A", "Nivel2_id", "Nivel2"))
            Consulta.Selected(New TField("A", "Nivel3_id", "Nivel3"))

            Consulta.From(New TFrom("Nivel4", "A", True))

            Consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            Consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel3))

            If Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Nivel4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Consulta.Where(New TField("A", "Nivel4_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Consulta.OrdenBy(New TField("A", "Nivel4_Nombre"), TipoOrden.Ascendente)

            If Consulta.Open Then

                For Each Row As DataRow In Consulta.Data.Rows
                    Dim Nivel4 As New TRegNivel4_PL
                    Nivel4.Nivel4_id = Row("Id")
                    Nivel4.Nivel1_id = Row("Nivel1")
                    Nivel4.Nivel2_id = Row("Nivel2")
                    Nivel4.Nivel3_id = Row("Nivel3")
                    Nivel4.Nombre = Row("Nombre")
                    Resultado.Add(Nivel4)
                Next
            Else
                Resultado = Nothing
            End If

            Return Resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row of the first table. A null name becomes an empty string, while the
    ''' key columns are assigned directly from the row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nivel2_id = .Item("Nivel2_id")
            _Cols.Nivel3_id = .Item("Nivel3_id")
            _Cols.Nivel4_id = .Item("Nivel4_id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel4_Nombre")), .Item("Nivel4_Nombre"), "")

        End With
    End Sub

    ''' <summary>
    ''' A MAX over the parent's rows returns a single row holding NULL when that parent has no
    ''' Nivel4 rows, which is the case that yields 1. If the query cannot open, this throws with the
    ''' query's message instead of returning a flag, and callers catch it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        Dim consulta As New TQuery(_Transaccion.Conexion)

        consulta.Selected(New TMax(New TField("A", "Nivel4_id"), "Maximo"))

        consulta.From(New TFrom("Nivel4", "A", True))

        consulta.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        consulta.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
        consulta.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
        consulta.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))

        If consulta.Open Then
            If IsDBNull(consulta.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return consulta.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(consulta.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Fills the four title fields with the configured names for each level. When the parameters
    ''' fail to load, it uses the plain defaults "Nivel1" to "Nivel4" instead.
    ''' </summary>
    Private Sub CargarTitulos()
        Dim Parametros As New TParametrosGeneral(_Transaccion.Conexion)

        If Parametros.Load Then

            _Cols.Titulo_Nivel1 = Parametros.Param.Nivel1_Name
            _Cols.Titulo_Nivel2 = Parametros.Param.Nivel2_Name
            _Cols.Titulo_Nivel3 = Parametros.Param.Nivel3_Name
            _Cols.Titulo_Nivel4 = Parametros.Param.Nivel4_Name
        Else

            _Cols.Titulo_Nivel1 = "Nivel1"
            _Cols.Titulo_Nivel2 = "Nivel2"
            _Cols.Titulo_Nivel3 = "Nivel3"
            _Cols.Titulo_Nivel4 = "Nivel4"

        End If
    End Sub
End Class
End Namespace
