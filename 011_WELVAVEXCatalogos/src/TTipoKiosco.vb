' Keeps one Kiosco_Tipo row in memory as Col and runs insert, update, delete and queries on that
' table through SQL builder objects bound to the inherited transaction's connection. Insert,
' Modify, Remove and ListKey all read their values from _Cols, so the caller fills Col, or loads
' it with ListKey, before calling them. Errors are not raised to the caller: each public method
' logs the message with Save_Msg, keeps it in _MsgError and returns False, or Nothing for
' Lista_General.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TTipoKiosco
    Inherits TManagerTable

    ''' <summary>
    ''' Current record, created with the instance so Col starts as a usable object; the setter
    ''' accepts any value, including Nothing.
    ''' </summary>
    Private _Cols As TRegTipoKiosco = New TRegTipoKiosco

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegTipoKiosco
        Get
            Return _Cols
        End Get
        Set(value As TRegTipoKiosco)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Dim Sql As TInsert

        Try

            Sql = New TInsert(_Transaccion.Conexion)

            ' The id is the table maximum plus one and is written into _Cols before the insert
            ' runs, so Col keeps it even if Execute fails; a failed max query throws and ends in
            ' the Catch below.
            _Cols.Kiosco_Tipo_Id = GetNext_Identity()
            Sql.Table = "Kiosco_Tipo"
            Sql.Into("Kiosco_Tipo_Id", New TValue(_Cols.Kiosco_Tipo_Id))
            Sql.Into("Kiosco_Tipo_Nombre", New TValue(_Cols.Kiosco_Tipo_Nombre))
            Sql.Into("Kiosco_Tipo_Fecha_Ult_Actualizacion", New TValue(Now()))

            If Sql.Execute Then
                Return True
            Else
                ' A False from Execute is logged with the fixed method name, while exceptions in
                ' the Catch are logged with ex.Source.
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function


    Public Overrides Function Modify() As Boolean
        Dim Sql As TUpdate

        Try

            Sql = New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Kiosco_Tipo"
            ' Only the name and timestamp are written; the id already in Col picks the row and is
            ' never changed.
            Sql.SetValue("Kiosco_Tipo_Nombre", New TValue(_Cols.Kiosco_Tipo_Nombre))
            Sql.SetValue("Kiosco_Tipo_Fecha_Ult_Actualizacion", New TValue(Now()))
            Sql.Where(New TField("Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Tipo_Id))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function


    Public Overrides Function Remove() As Boolean
        Dim Sql As TDelete

        Try

            Sql = New TDelete(_Transaccion.Conexion)

            Sql.Table = "Kiosco_Tipo"
            Sql.Where(New TField("Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Tipo_Id))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function ListKey() As Boolean

        Try

            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Kiosco_Tipo_Id"))
            Sql.Selected(New TField("A", "Kiosco_Tipo_Nombre"))
            Sql.Selected(New TField("A", "Kiosco_Tipo_Fecha_Ult_Actualizacion"))
            Sql.From(New TFrom("Kiosco_Tipo", "A", True))
            ' Finds the row whose id equals Col's current id, so Col.Kiosco_Tipo_Id must be set
            ' first.
            Sql.Where(New TField("Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Tipo_Id))

            If Sql.Open Then

                ' Zero rows sets _Eof and a fixed message but, unlike a failed query, is not
                ' passed to Save_Msg.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result is added, and Record_Load then reads row 0 of
                    ' table 0, which relies on this result being the first table in _Data.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function


    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try

            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)

            ' The columns are aliased Id and Nombre, so callers read the rows by those names.
            Sql.Selected(New TField("A", "Kiosco_Tipo_Id", "Id"))
            Sql.Selected(New TField("A", "Kiosco_Tipo_Nombre", "Nombre"))
            Sql.From(New TFrom("Kiosco_Tipo", "A", True))
            Sql.Where(New TField("Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' TipoFiltro adds at most one more condition: Nombre matches Param.Nombre with
            ' Parecido, Id compares for equality, and any other value adds none.
            Select Case Param.TipoFiltro
                Case TParam.Nombre
                    Sql.Where(New TField("A", "Kiosco_Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case TParam.Id
                    Sql.Where(New TField("A", "Kiosco_Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End Select

            Sql.OrdenBy(New TField("A", "Kiosco_Tipo_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then

                ' An empty result still counts as success: _Eof becomes True, True is returned,
                ' and Col stays as it was because Record_Load is not called.
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Function Lista_General() As List(Of TRegTipoKiosco)
        Try
            Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegTipoKiosco)

            Sql.Selected(New TField("A", "Kiosco_Tipo_Id"))
            Sql.Selected(New TField("A", "Kiosco_Tipo_Nombre"))
            Sql.Selected(New TField("A", "Kiosco_Tipo_Fecha_Ult_Actualizacion"))
            Sql.From(New TFrom("Kiosco_Tipo", "A", True))

            If Sql.Open Then

                ' Each row becomes a new record with Id and Nombre, in whatever order the query
                ' returns them, since no ordering is set.
                Lista = (From Datos In Sql.Data.Rows.Cast(Of Object)() Select New TRegTipoKiosco() With {
                    .Kiosco_Tipo_Id = Datos("Kiosco_Tipo_Id"),
                    .Kiosco_Tipo_Nombre = Datos("Kiosco_Tipo_Nombre")
                    }).ToList
            Else
                ' Throwing sends a failed query to the Catch, which returns Nothing rather than an
                ' empty list.
                Throw New Exception(Sql.MSG_Error)
            End If
            Return Lista

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function
    Protected Overrides Sub Record_Load()

        With _Data.Tables(0).Rows(0)

            _Cols.Kiosco_Tipo_Id = .Item("Kiosco_Tipo_Id")
            ' A null name is stored as an empty string; the id is assigned with no such check.
            _Cols.Kiosco_Tipo_Nombre = CStr(IIf(Not IsDBNull(.Item("Kiosco_Tipo_Nombre")), .Item("Kiosco_Tipo_Nombre"), ""))

        End With

    End Sub

    ''' <summary>
    ''' Returns one more than the largest Kiosco_Tipo_Id found, e.g. 7 gives 8; a null maximum
    ''' gives 1, and a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Sql As TQuery = New TQuery(_Transaccion.Conexion)
        Dim IdTemp As Long

        Sql.Selected(New TMax(New TField("A", "Kiosco_Tipo_Id"), "Maximo"))
        Sql.From(New TFrom("Kiosco_Tipo", "A", True))

        If Sql.Open Then
            ' MAX over the whole table returns one row even when the table is empty, so row 0
            ' always exists and a null there means no ids yet.
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                IdTemp = 1
            Else
                IdTemp = CLng(Sql.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' Not caught here; when called from Insert, its Catch turns this into a False result.
            Throw New Exception(Sql.MSG_Error)
        End If

        Return IdTemp

    End Function

End Class
