' Stores categories of e-commerce articles in the table Categoria_Articulo_Ecommerce, keyed by
' company (Emp_Id) plus category id. Each operation builds a query object on the current
' transaction's connection from the values held in Col, then runs it. On failure the message is
' logged through Save_Msg and kept in _MsgError, and False is returned instead of an exception
' being raised. Insert first gets the next per-company id from GetNext_Identity. ListKey loads one
' row into _Data and copies it into Col through Record_Load, while List fills _Data with a
' filtered set and resets Col.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TCategoriaArticuloEcommerce
    Inherits TManagerTable

    ''' <summary>
    ''' Working record shared by all operations: Insert, Modify, Remove and ListKey read their key
    ''' and values from it, and Record_Load writes into it.
    ''' </summary>
    Private _Cols As New TRegCategoriaArticuloEcommerce

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegCategoriaArticuloEcommerce
        Get
            Return _Cols
        End Get
        Set(value As TRegCategoriaArticuloEcommerce)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New TInsert(Me._Transaccion.Conexion)

            ' The id is computed here, overwriting whatever Col held, so after a successful insert
            ' the caller can read the new id from Col. If GetNext_Identity throws, the Catch below
            ' logs the error and returns False.
            _Cols.Categoria_Id = GetNext_Identity()


            Sql.Table = "Categoria_Articulo_Ecommerce"

            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))

            Sql.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            Sql.Into("Categoria_Nombre", New TValue(_Cols.Nombre))

            ' The update timestamp uses the local clock, both here and in Modify.
            Sql.Into("Categoria_Fec_Actualizacion", New TValue(Now))


            If Sql.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Only the name and timestamp are rewritten; Emp_Id and Categoria_Id in Col act solely as the
    ''' key that selects the row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim Sql As New TUpdate(Me._Transaccion.Conexion)

            Sql.Table = "Categoria_Articulo_Ecommerce"

            Sql.SetValue("Categoria_Nombre", New TValue(_Cols.Nombre))

            Sql.SetValue("Categoria_Fec_Actualizacion", New TValue(Now))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If Sql.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(Me._Transaccion.Conexion)

            Sql.Table = "Categoria_Articulo_Ecommerce"

            ' Both key columns are filtered, so only the row of this company and category is
            ' deleted.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            If Sql.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Categoria_Id"))
            Sql.Selected(New TField("A", "Categoria_Nombre"))

            Sql.From(New TFrom("Categoria_Articulo_Ecommerce", "A", True))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

            ' An open query with zero rows still returns False, with "No hay datos" and Col reset,
            ' so _Eof is what tells "not found" apart from a query error.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the fresh result Tables(0), which is the table
                    ' Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(Sql.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            ' Columns come back under the aliases Id and Nombre, so these rows do not match the
            ' names Record_Load reads, and List does not call it.
            Sql.Selected(New TField("A", "Categoria_Id", "Id"))
            Sql.Selected(New TField("A", "Categoria_Nombre", "Nombre"))

            Sql.From(New TFrom("Categoria_Articulo_Ecommerce", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' With TipoFiltro Id the match is exact, with Nombre it uses the Parecido comparison,
            ' and with any other value every category of the company is returned.
            If Param.TipoFiltro = TParam.ParamFiltro.Id Then


                Sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ElseIf Param.TipoFiltro = TParam.ParamFiltro.Nombre Then

                Sql.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            End If

            Sql.OrdenBy(New TField("A", "Categoria_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                ' Unlike ListKey, an empty result still returns True; _Eof is set and the empty
                ' table is kept in _Data.
                _Eof = (Sql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""

                _Cols.Initialize()

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim od As DataRow
        ' Only the first row is read; this is reached from ListKey only after RowCount > 0 has
        ' been checked.
        od = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = od.Item("Emp_Id")
        _Cols.Categoria_Id = od.Item("Categoria_Id")
        ' A null name is stored as an empty string so Col.Nombre never holds DBNull.
        _Cols.Nombre = IIf(Not IsDBNull(od.Item("Categoria_Nombre")), od.Item("Categoria_Nombre"), "")

        od = Nothing

    End Sub

    ''' <summary>
    ''' Returns MAX(Categoria_Id) + 1 within the company in Col.Emp_Id, so Col.Emp_Id must be set
    ''' first. For example, if that company's highest id is 7 the result is 8, and a company with no
    ''' rows gives a null MAX and therefore 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim sql As New TQuery(Me._Transaccion.Conexion)

        sql.Selected(New TMax(New TField("A", "Categoria_Id"), "Maximo"))
        sql.From(New TFrom("Categoria_Articulo_Ecommerce", "A", True))
        sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If sql.Open Then
            If Not IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return sql.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            ' When the query cannot open, the error is raised so the insert fails and is logged.
            Throw New Exception(sql.MSG_Error)
        End If

    End Function
End Class
