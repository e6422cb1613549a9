' Reads and writes the Afiliado_Parentesco table through the TManagerTable base: insert, update
' and delete by id, a single-record lookup, a lookup of the titular row, a filtered listing and a
' typed list. Writes take their values from _Cols, while ListKey and ListKey_Titular copy the
' first row they find back into _Cols through Record_Load. List keeps its result in _Data and
' resets _Cols instead of loading it. Every failure is passed to Save_Msg and copied into
' _MsgError; the Boolean methods then return False and Lista returns Nothing. Insert draws its key
' from GetNext_Identity, so a caller supplies only Nombre and Titular.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TAfiliadoParentesco
    Inherits TManagerTable
    ''' <summary>
    ''' The current record, read by Insert, Modify and Remove and filled by ListKey and
    ''' ListKey_Titular.
    ''' </summary>
    Private _Cols As TRegAfiliadoParentesco = New TRegAfiliadoParentesco

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Metodos"

    ''' <summary>
    ''' Setting Col replaces the record object, so later writes read from the new instance.
    ''' </summary>
    Public Property Col As TRegAfiliadoParentesco
        Get
            Return _Cols
        End Get
        Set(value As TRegAfiliadoParentesco)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            Dim _Tabla = New TInsert(_Transaccion.Conexion)
            _Tabla.Table = "Afiliado_Parentesco"
            ' The key is assigned before the write, so after a successful insert _Cols.Id holds
            ' the new key; if the highest Id is 7 the row goes in as 8. If GetNext_Identity
            ' throws, the catch returns False and nothing is executed.
            _Cols.Id = GetNext_Identity()
            _Tabla.Into("Parentesco_Id", New TValue(_Cols.Id))
            _Tabla.Into("Parentesco_Nombre", New TValue(_Cols.Nombre))
            _Tabla.Into("Parentesco_Titular", New TValue(_Cols.Titular))
            ' The update timestamp comes from the clock of the machine running this code, not from
            ' _Cols.
            _Tabla.Into("Parentesco_Fec_Actualizacion", New TValue(Now))
            If _Tabla.Execute Then
                Insert = True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "Insert")
                _MsgError = _Tabla.MSG_Error
                Insert = False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Writes Nombre, Titular and a fresh timestamp to the row whose Parentesco_Id equals _Cols.Id;
    ''' the Id column itself is never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Tabla = New TUpdate(_Transaccion.Conexion)
            _Tabla.Table = "Afiliado_Parentesco"
            _Tabla.SetValue("Parentesco_Nombre", New TValue(_Cols.Nombre))
            _Tabla.SetValue("Parentesco_Titular", New TValue(_Cols.Titular))
            _Tabla.SetValue("Parentesco_Fec_Actualizacion", New TValue(Now))
            _Tabla.Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Tabla.Execute Then
                Modify = True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "Modify")
                _MsgError = _Tabla.MSG_Error
                Modify = False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Only _Cols.Id is read; the other record fields play no part in the delete.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Tabla = New TDelete(_Transaccion.Conexion)
            _Tabla.Table = "Afiliado_Parentesco"
            _Tabla.Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Tabla.Execute Then
                Remove = True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "Remove")
                _MsgError = _Tabla.MSG_Error
                Remove = False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    ''' <summary>
    ''' On a hit the result replaces _Data and its first row is loaded into _Cols. On a miss _Eof is
    ''' set, the message becomes "No hay datos" and _Cols is reset, which also clears the Id the
    ''' caller searched for. A failed query leaves _Data and _Cols as they were.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            _Tabla.Selected(New TField("A", "Parentesco_Id"))
            _Tabla.Selected(New TField("A", "Parentesco_Nombre"))
            _Tabla.Selected(New TField("A", "Parentesco_Titular"))
            _Tabla.From(New TFrom("Afiliado_Parentesco", "A", True))
            _Tabla.Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual,
                         New TValue(_Cols.Id))
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new result has to be the first
                    ' table after Clear.
                    Clear()
                    _Data.Tables.Add(_Tabla.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "ListKey")
                _MsgError = _Tabla.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function


    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            ' The aliases Nombre and Titular differ from the column names Record_Load reads, so
            ' Record_Load cannot be used on this result.
            _Tabla.Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
            _Tabla.Selected(New TField("A", "Parentesco_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Parentesco_Titular", "Titular"))
            _Tabla.From(New TFrom("Afiliado_Parentesco", "A", True))
            ' TParam.Name gives a Parecido match on the name, TParam.Id an exact match on the key,
            ' and any other filter type adds no condition and returns every row, ordered by name.
            If Param.TipoFiltro = TParam.Name Then
                _Tabla.Where(New TField("A", "Parentesco_Nombre"), OperadoresFiltros.Parecido,
                             New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Tabla.Where(New TField("A", "Parentesco_Id"), OperadoresFiltros.Igual,
                             New TValue(Param.Id))
            End If
            _Tabla.OrdenBy(New TField("A", "Parentesco_Nombre"), TipoOrden.Ascendente)
            If _Tabla.Open Then
                ' An empty result still returns True; only _Eof shows that no rows came back.
                _Eof = _Tabla.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, _Tabla.MSG_Error, "List")
                _MsgError = _Tabla.MSG_Error
                List = False
            End If
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but maps the rows into new objects, leaving _Data, _Eof and
    ''' _Cols untouched. No match gives an empty list; a failed query is thrown into the catch,
    ''' which returns Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAfiliadoParentesco)
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegAfiliadoParentesco)
            _Tabla.Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
            _Tabla.Selected(New TField("A", "Parentesco_Nombre", "Nombre"))
            _Tabla.Selected(New TField("A", "Parentesco_Titular", "Titular"))
            _Tabla.From(New TFrom("Afiliado_Parentesco", "A", True))
            If Param.TipoFiltro = TParam.Name Then
                _Tabla.Where(New TField("A", "Parentesco_Nombre"), OperadoresFiltros.Parecido,
                             New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Tabla.Where(New TField("A", "Parentesco_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            _Tabla.OrdenBy(New TField("A", "Parentesco_Nombre"), TipoOrden.Ascendente)
            If _Tabla.Open Then
                ' These conversions have no DBNull checks, unlike Record_Load; a null Nombre or
                ' Titular makes the conversion throw, and the method then returns Nothing.
                _Lista = (From A In _Tabla.Data.Rows
                          Select New TRegAfiliadoParentesco With {
                              .Id = CInt(A("Parentesco_Id")),
                              .Nombre = CStr(A("Nombre")),
                              .Titular = CBool(A("Titular"))}).ToList
            Else
                Throw New System.Exception(_Tabla.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same outcomes as ListKey, but the filter is Parentesco_Titular = 1 instead of the key, and a
    ''' failed query is thrown so the catch logs it under this method's name.
    ''' </summary>
    Function ListKey_Titular() As Boolean
        Try
            Dim _Tabla As New TQuery(_Transaccion.Conexion)
            _Tabla.Selected(New TField("A", "Parentesco_Id"))
            _Tabla.Selected(New TField("A", "Parentesco_Nombre"))
            _Tabla.Selected(New TField("A", "Parentesco_Titular"))
            _Tabla.From(New TFrom("Afiliado_Parentesco", "A", True))
            _Tabla.Where(New TField("Parentesco_Titular"), OperadoresFiltros.Igual,
                         New TValue(1))
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Tabla.Data)
                    ' With no ordering, if several rows are titular any one of them can end up in
                    ' _Cols; all of them stay in _Data.
                    Record_Load()
                    ListKey_Titular = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey_Titular = False
                End If
            Else
                Throw New System.Exception(_Tabla.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Titular")
            _MsgError = ex.Message
            ListKey_Titular = False
        End Try
    End Function


    ''' <summary>
    ''' Needs at least one row in _Data.Tables(0), which both callers check with RowCount &gt; 0. Id
    ''' is converted with no DBNull check, while a null Nombre becomes "" and a null Titular becomes
    ''' False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = CInt(.Item("Parentesco_Id"))
            _Cols.Nombre =
                CStr(
                    IIf(Not IsDBNull(.Item("Parentesco_Nombre")), .Item("Parentesco_Nombre"), ""))
            _Cols.Titular =
                CBool(
                    IIf(Not IsDBNull(.Item("Parentesco_Titular")), .Item("Parentesco_Titular"),
                        False))
        End With
    End Sub

    ''' <summary>
    ''' The next key is MAX(Parentesco_Id) + 1. For example, if the highest Id is 7, this
    ''' returns 8. An empty table gives NULL, so 1; a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Tabla As New TQuery(_Transaccion.Conexion)
        _Tabla.Selected(New TMax(New TField("A", "Parentesco_Id"), "Maximo"))
        _Tabla.From(New TFrom("Afiliado_Parentesco", "A", True))

        If _Tabla.Open Then
            If IsDBNull(_Tabla.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Tabla.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New System.Exception(_Tabla.MSG_Error)
        End If
    End Function

#End Region
End Class
