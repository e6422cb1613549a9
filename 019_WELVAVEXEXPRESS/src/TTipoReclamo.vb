' Maps rows of the Exp_Tipo_Reclamo table, keyed by company (Emp_id) and type (Tipo_id), to the
' single TRegTipoReclamo record exposed as Col, building insert, update, delete and select
' statements on the connection of the inherited _Transaccion. Insert assigns Tipo_id itself
' through GetNext_Identity, while Modify and Remove locate their row by the Emp_id and Tipo_id
' already in Col, so Col must hold both keys before those calls. ListKey loads one matching row
' into Col through Record_Load; List instead leaves an Id/Nombre result set in _Data and resets
' Col. Insert, Modify, Remove, ListKey and List catch their own exceptions and report failure by
' returning False, with the error text stored in _MsgError and passed to
' MENSAJES.Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TTipoReclamo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    '===========================================================================================================================================================================================
    ' ATRIBUTOS METODOS
    '===========================================================================================================================================================================================
    Private _Cols As TRegTipoReclamo

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Col starts as an empty record, so keys can be assigned to it right after construction
        ' without the caller creating one.
        _Cols = New TRegTipoReclamo
    End Sub

    ''' <summary>
    ''' Whatever record is assigned here becomes both the source of keys for every statement and the
    ''' target that ListKey fills.
    ''' </summary>
    Public Property Col() As TRegTipoReclamo
        Get
            Col = _Cols
        End Get
        Set(ByVal Value As TRegTipoReclamo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' Any Tipo_id the caller set is overwritten, and it is written back into Col so the
            ' new id can be read after a successful insert. Emp_id must already be set, because
            ' numbering is per company. If the lookup fails it throws, and the Catch below turns
            ' that into False.
            _Cols.Tipo_id = GetNext_Identity()

            With _Insert
                .Table = "Exp_Tipo_Reclamo"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Tipo_id", New TValue(_Cols.Tipo_id))
                .Into("Tipo_Nombre", New TValue(_Cols.Nombre))
                ' The timestamp is taken from the local clock, not from Col.Fec_Actualizacion,
                ' unlike in Modify.
                .Into("Tipo_Fec_Actualizacion", New TValue(Now()))

                If .Execute Then
                    Insert = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Insert = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim _Update As New TUpdate(_Transaccion.Conexion)

            With _Update
                .Table = "Exp_Tipo_Reclamo"

                .SetValue("Tipo_Nombre", New TValue(_Cols.Nombre))
                ' Modify stores Col.Fec_Actualizacion exactly as it is, so the caller must set it;
                ' after ListKey it still holds the stored value.
                .SetValue("Tipo_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))

                ' Only the row whose Emp_id and Tipo_id match the values in Col is targeted;
                ' Tipo_Nombre can change, but neither key can.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_id))

                If .Execute Then
                    Modify = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update")
                    _MsgError = .MSG_Error
                    Modify = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)

            With _Delete
                .Table = "Exp_Tipo_Reclamo"

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_id))

                If .Execute Then
                    Remove = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Remove = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message

            Remove = False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean

        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Tipo_id"))
                .Selected(New TField("A", "Tipo_Nombre"))
                .Selected(New TField("A", "Tipo_Fec_Actualizacion"))

                .From(New TFrom("Exp_Tipo_Reclamo", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Tipo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_id))

                ' Open returning False means the query itself failed, whereas a RowCount of 0
                ' means it ran but found no row with that key pair.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads table 0, row 0 of _Data, so the new result is added
                        ' after Clear and just before loading.
                        Clear()
                        _Data.Tables.Add(.Data)

                        Record_Load()

                        ListKey = True
                    Else
                        ' When no row matches, Col is reset so values from an earlier load do not
                        ' remain, and the method returns False exactly as it does on an error;
                        ' only _Eof being True tells the two cases apart.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    ListKey = False
                End If
            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False

        End Try

    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _qry As New TQuery(_Transaccion.Conexion)

            With _qry
                .Selected(New TField("A", "Tipo_id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))

                .From(New TFrom("Exp_Tipo_Reclamo", "A", True))

                ' The company filter is always applied. TipoFiltro adds at most one further
                ' filter, on the id or on the name; any other value lists every type of the
                ' company.
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                If Param.TipoFiltro = TParam.FiltrarId Then
                    .Where(New TField("A", "Tipo_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                If Param.TipoFiltro = TParam.FiltrarNombre Then
                    .Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                If .Open Then
                    ' Unlike ListKey, an empty result still returns True, and the emptiness shows
                    ' only in _Eof.
                    _Eof = .RowCount <= 0

                    Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""
                    ' The columns are aliased Id and Nombre, so they do not match the names
                    ' Record_Load reads; Col is reset instead of being loaded from the list.
                    _Cols.Initialize()

                    List = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Row 0 must exist. ListKey calls this only after checking that RowCount is greater than 0,
    ''' and the column names must match the unaliased ones that ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables.Item(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Tipo_id = .Item("Tipo_id")
            _Cols.Nombre = .Item("Tipo_Nombre")
            _Cols.Fec_Actualizacion = .Item("Tipo_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Next number is MAX(Tipo_id) + 1 within the company in Col.Emp_id, so each company numbers
    ''' its types from 1 on its own. Example: highest 7 gives 8; no rows makes MAX null and gives 1.
    ''' A failed query throws with its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Qry As New TQuery(_Transaccion.Conexion)

        With _Qry
            .Selected(New TMax(New TField("A", "Tipo_id"), "Maximo"))

            .From(New TFrom("Exp_Tipo_Reclamo", "A", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    GetNext_Identity = 1
                Else
                    GetNext_Identity = .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
