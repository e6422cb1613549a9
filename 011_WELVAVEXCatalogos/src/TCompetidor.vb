' Reads and writes rows of the Competidor table, each keyed by the pair Emp_Id and Competidor_Id,
' through query objects built on the connection of the inherited _Transaccion. The current row
' lives in Col: callers fill it before Insert, Modify, Remove or ListKey, and ListKey refills it
' from the database through Record_Load. List leaves a result table in the inherited _Data, while
' Lista returns the same rows as typed records. Each operation catches its errors, passes the
' message to Save_Msg, keeps it in _MsgError and reports failure as False or Nothing instead of
' throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES.Metodos
Public Class TCompetidor
    Inherits TManagerTable
    ''' <summary>
    ''' Current record; its Emp_Id must be set before Insert, because the next Competidor_Id is
    ''' counted per company.
    ''' </summary>
    Dim _Cols As TRegCompetidor
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegCompetidor
    End Sub

    Public Property Col() As TRegCompetidor
        Get
            Return _Cols
        End Get
        Set(value As TRegCompetidor)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Col.Comp_Id is set before the row is built, so after the call it holds the number used, even
    ''' when the insert then fails. If GetNext_Identity throws, the Catch below turns that into
    ''' False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Consulta As New TInsert(_Transaccion.Conexion)
            Consulta.Table = "Competidor"
            ' Example: when the highest Competidor_Id for Emp_Id 3 is 7, this row gets 8.
            _Cols.Comp_Id = GetNext_Identity()
            Consulta.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Consulta.Into("Competidor_Id", New TValue(_Cols.Comp_Id))
            Consulta.Into("Competidor_Nombre", New TValue(_Cols.Nombre))
            Consulta.Into("Competidor_Activo", New TValue(_Cols.Activo))
            ' Now.Date keeps only today's date, with the time at midnight.
            Consulta.Into("Competidor_Fec_Actualizacion", New TValue(Now.Date))
            If Consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, Consulta.MSG_Error, "Insert")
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
    ''' Only name, active flag and timestamp are written; the two key values in Col pick the row and
    ''' are never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Consulta As New TUpdate(_Transaccion.Conexion)
            Consulta.Table = "Competidor"
            Consulta.SetValue("Competidor_Nombre", New TValue(_Cols.Nombre))
            Consulta.SetValue("Competidor_Activo", New TValue(_Cols.Activo))
            ' Unlike Insert, the full current date and time is stored.
            Consulta.SetValue("Competidor_Fec_Actualizacion", New TValue(Now))

            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Competidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comp_Id))

            If Consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, Consulta.MSG_Error, "Modify")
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
    ''' Deletes the row matching both key parts in Col; the rest of Col is not used.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Consulta As New TDelete(_Transaccion.Conexion)
            Consulta.Table = "Competidor"
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Competidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comp_Id))
            If Consulta.Execute Then
                Return True
            Else
                Save_Msg(Me, Consulta.MSG_Error, "Remove")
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
    ''' Looks up one competitor by the keys in Col and, when found, copies it back into Col through
    ''' Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Competidor_Id"))
            Consulta.Selected(New TField("A", "Competidor_Nombre"))
            Consulta.Selected(New TField("A", "Competidor_Activo"))
            Consulta.From(New TFrom("Competidor", "A"))

            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Consulta.Where(New TField("Competidor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comp_Id))

            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads row 0 of Tables(0), so this sequence must leave the new
                    ' result as that table.
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                Else
                    ' No match counts as failure: _Eof is set and Col is reset, so it no longer
                    ' holds the keys that were searched for.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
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
    ''' Fills _Data with the company's competitors ordered by name, with columns renamed Id, Nombre
    ''' and Activo.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Competidor_Id", "Id"))
            Consulta.Selected(New TField("A", "Competidor_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Competidor_Activo", "Activo"))
            Consulta.From(New TFrom("Competidor", "A", True))
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' A name filter matches by likeness, a code filter exactly; any other TipoFiltro lists
            ' every competitor of the company.
            If Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Competidor_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                Consulta.Where(New TField("A", "Competidor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Consulta.OrdenBy(New TField("A", "Competidor_Nombre"), TipoOrden.Ascendente)

            If Consulta.Open Then
                ' An empty result still returns True; only _Eof tells the caller that no rows came
                ' back.
                _Eof = (Consulta.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, so after List it describes no row.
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
    ''' Runs the same query as List but returns new TRegCompetidor objects without touching _Data.
    ''' An empty result gives an empty list, while a failure gives Nothing, so callers must check
    ''' for both.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCompetidor)
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegCompetidor)

            Consulta.Selected(New TField("A", "Competidor_Id", "Id"))
            Consulta.Selected(New TField("A", "Competidor_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Competidor_Activo", "Activo"))
            Consulta.From(New TFrom("Competidor", "A", True))
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


            If Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Competidor_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                Consulta.Where(New TField("A", "Competidor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Consulta.OrdenBy(New TField("A", "Competidor_Nombre"), TipoOrden.Ascendente)

            If Consulta.Open Then
                ' Each record gets only Comp_Id, Nombre and Activo; Emp_Id is not selected, so it
                ' is left unset.
                _Lista = (From A In Consulta.Data.Rows
                             Select _Table = New TRegCompetidor With {
                                 .Comp_Id = A("Id"),
                                 .Nombre = A("Nombre"),
                                 .Activo = A("Activo")
                        }).ToList()
            Else
                ' Throwing here sends the query error to the Catch below, which logs it and
                ' returns Nothing.
                Throw New Exception(Consulta.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the loaded table into Col, after Initialize resets it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Comp_Id = .Item("Competidor_Id")
            ' Key columns are read as they are, while a null name becomes an empty string and a
            ' null active flag becomes False.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Competidor_Nombre")), .Item("Competidor_Nombre"), "")
            _Cols.Activo = IIf(Not IsDBNull(.Item("Competidor_Activo")), .Item("Competidor_Activo"), False)
        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the highest Competidor_Id of the company in Col.Emp_Id, so numbering
    ''' is separate for each company.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Competidor_Id"), "Maximo"))
        Consulta.From(New TFrom("Competidor", "A", True))
        Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Consulta.Open Then
            ' MAX over no rows yields null, which is how a company's first competitor gets 1.
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Consulta.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises its error, so no number is returned that could collide with an
            ' existing row.
            Throw New Exception(Consulta.MSG_Error)
        End If
    End Function

End Class
