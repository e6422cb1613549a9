' Maintains rows of the Nivel4 table, the fourth level of a hierarchy keyed by company and three
' parent level ids. The _Cols record is shared by the methods in this class. Callers set its key
' fields before Insert, Modify, Remove or ListKey, and ListKey refills it from the query result
' through Record_Load and then CargarTitulos. List loads a filtered id/name table into the
' inherited _Data set and resets _Cols, while Lista returns the same rows as new record objects
' and leaves _Data untouched. The public methods catch exceptions, log them through Save_Msg and
' keep the text in _MsgError instead of rethrowing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Public Class TNivel4
    Inherits TManagerTable
    ''' <summary>
    ''' Shared record buffer: its key fields drive every WHERE clause and the identity lookup, and
    ''' ListKey overwrites it with the loaded row.
    ''' </summary>
    Private _Cols As New TRegNivel4
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegNivel4
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegNivel4)
            _Cols = Value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Nivel4"
            ' GetNext_Identity filters on the parent keys already in _Cols, so Emp_id and Nivel1
            ' to Nivel3 must be set before calling Insert. The new id is stored back in _Cols so
            ' the caller can read it afterwards. If the lookup throws, or the Long does not fit in
            ' Int32, the Catch below returns False and no INSERT runs.
            _Cols.Nivel4_id = CType(GetNext_Identity(), Int32)
            Sql.Into("Emp_id", New TValue(_Cols.Emp_id))
            Sql.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            Sql.Into("Nivel2_id", New TValue(_Cols.Nivel2_id))
            Sql.Into("Nivel3_id", New TValue(_Cols.Nivel3_id))
            Sql.Into("Nivel4_id", New TValue(_Cols.Nivel4_id))
            Sql.Into("Nivel4_Nombre", New TValue(_Cols.Nombre))
            ' The update stamp comes from the local clock of this process.
            Sql.Into("Nivel4_Fec_Actualizacion", New TValue(Now))
            ' A failed execute is logged under the name "Insert", and its message is kept in
            ' _MsgError for the caller.
            If Not Sql.Execute Then
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
            Return True
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the update stamp change. The five key columns serve only as the filter, so
    ''' moving a row to another parent or id means Remove followed by Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Nivel4"

            Sql.SetValue("Nivel4_Nombre", New TValue(_Cols.Nombre))
            Sql.SetValue("Nivel4_Fec_Actualizacion", New TValue(Now))

            ' All five key parts are needed, because Nivel4_id restarts under each parent branch.
            ' Filtering on Nivel4_id alone would match rows in other branches.
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            Sql.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))

            If Not Sql.Execute Then
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
            Return True
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            ' Deletes by the same five-column key as Modify, so every key field in _Cols must be
            ' set first.
            Dim Sql As New TDelete(_Transaccion.Conexion)
            Sql.Table = "Nivel4"
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            Sql.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))
            If Not Sql.Execute Then
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
            Return True
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one row by the full key. A hit fills _Cols and the titles and returns True. A miss
    ''' sets _Eof and "No hay datos", resets _Cols, key fields included, and returns False. A failed
    ''' Open falls through to the generic error path.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Nivel1_id"))
            Sql.Selected(New TField("A", "Nivel2_id"))
            Sql.Selected(New TField("A", "Nivel3_id"))
            Sql.Selected(New TField("A", "Nivel4_id"))
            Sql.Selected(New TField("A", "Nivel4_Nombre"))

            Sql.From(New TFrom("Nivel4", "A", True))

            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
            Sql.Where(New TField("Nivel4_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel4_id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads row 0 of Tables(0), so the query result must be the first
                    ' table in _Data at this point.
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    ' Titles are set after Record_Load, which starts by calling Initialize on
                    ' _Cols.
                    CargarTitulos()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            End If
            Save_Msg(Me, Sql.MSG_Error, "ListKey")
            _MsgError = Sql.MSG_Error
            Return False
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads an id/name list for one parent branch. The name column header is the Nivel4 label
    ''' configured in the general parameters, or "Nivel4" if they fail to load. TipoFiltro adds a
    ''' name or id condition; any other value returns the whole branch.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim ParamGen As New TParametrosGeneral(_Transaccion.Conexion)
            Dim Nom As String
            If ParamGen.Load Then
                Nom = ParamGen.Param.Nivel4_Name
            Else
                Nom = "Nivel4"
            End If

            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Nivel4_id", "Id"))
            Sql.Selected(New TField("A", "Nivel4_Nombre", Nom))

            Sql.From(New TFrom("Nivel4", "A", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel3))
            If Param.TipoFiltro = TParam.Nombre Then
                ' The name is matched with the Parecido operator on a TConjunto built from
                ' Param.Nombre.
                Sql.Where(New TField("A", "Nivel4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Nivel4_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sql.OrdenBy(New TField("A", "Nivel4_Nombre"), TipoOrden.Ascendente)
            If Sql.Open Then
                ' An empty result still counts as success. Callers tell it apart through _Eof, not
                ' the return value.
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                ' _Cols is reset, so after List it no longer holds a key that Modify or Remove
                ' could use.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Applies the same filters as List but returns record objects. It gives an empty list when
    ''' nothing matches, and Nothing when Open fails or an exception occurs. Only the exception path
    ''' logs and sets _MsgError.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel4)
        Try
            Dim L As New List(Of TRegNivel4)
            Dim ParamGen As New TParametrosGeneral(_Transaccion.Conexion)
            Dim Nom As String
            If ParamGen.Load Then
                Nom = ParamGen.Param.Nivel4_Name
            Else
                Nom = "Nivel4"
            End If

            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Nivel4_id", "Id"))
            ' The fixed alias "Nivel" is what the mapping below reads, whatever label is
            ' configured.
            Sql.Selected(New TField("A", "Nivel4_Nombre", "Nivel"))

            Sql.From(New TFrom("Nivel4", "A", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel3))
            If Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("A", "Nivel4_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Nivel4_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Sql.OrdenBy(New TField("A", "Nivel4_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                If Sql.RowCount > 0 Then

                    ' A null name becomes "". Only Nombre and Nivel4_id are filled, so the parent
                    ' keys and titles in each record stay at their defaults.
                    L = (From A In Sql.Data.Rows Select New TRegNivel4 With {.Nombre = CType(IIf(Not IsDBNull(A("Nivel")), A("Nivel"), ""), String), .Nivel4_id = CInt(A("Id"))}).ToList
                End If
            Else
                L = Nothing
            End If
            Return L
        Catch exc As Exception
            Save_Msg(Me, exc.Message, exc.Source)
            _MsgError = exc.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Copies row 0 of the first table into _Cols after Initialize. The key columns are cast
    ''' directly, while a null name becomes "".
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CType(.Item("Emp_id"), Int32)
            _Cols.Nivel1_id = CType(.Item("Nivel1_id"), Int32)
            _Cols.Nivel2_id = CType(.Item("Nivel2_id"), Int32)
            _Cols.Nivel3_id = CType(.Item("Nivel3_id"), Int32)
            _Cols.Nivel4_id = CType(.Item("Nivel4_id"), Int32)
            _Cols.Nombre = CType(IIf(Not IsDBNull(.Item("Nivel4_Nombre")), .Item("Nivel4_Nombre"), ""), String)
        End With
    End Sub
    ''' <summary>
    ''' Next free Nivel4_id within one Emp_id/Nivel1/Nivel2/Nivel3 branch, so ids restart at 1 under
    ''' every parent. For example, existing ids 1, 2 and 5 in a branch give 6. An empty branch,
    ''' where MAX is null, gives 1. A failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(_Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Nivel4_id"), "Maximo"))
        Sql.From(New TFrom("Nivel4", "A", True))
        Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
        Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))
        Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_id))
        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The MAX is read as an object and 1 is added, for example a stored maximum of 5
                ' returns 6.
                Return Sql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Insert's Catch turns this into a False result, with this message in _MsgError.
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Fills the four level titles from the general parameters. If they fail to load, it falls back
    ''' to the literal names "Nivel1" to "Nivel4". Only ListKey calls it.
    ''' </summary>
    Private Sub CargarTitulos()
        Dim ParamC3 As New TParametrosGeneral(_Transaccion.Conexion)
        If ParamC3.Load Then
            _Cols.Titulo_Nivel1 = ParamC3.Param.Nivel1_Name
            _Cols.Titulo_Nivel2 = ParamC3.Param.Nivel2_Name
            _Cols.Titulo_Nivel3 = ParamC3.Param.Nivel3_Name
            _Cols.Titulo_Nivel4 = ParamC3.Param.Nivel4_Name
        Else
            _Cols.Titulo_Nivel1 = "Nivel1"
            _Cols.Titulo_Nivel2 = "Nivel2"
            _Cols.Titulo_Nivel3 = "Nivel3"
            _Cols.Titulo_Nivel4 = "Nivel4"
        End If
    End Sub
End Class
