' Maps rows of the SubCategoria_Proveedor table, keyed by Emp_Id, Categoria_Id and
' SubCategoria_Id, to the TRegSubCategoriaProv record held in _Cols. It builds its insert, update,
' delete and select statements with the query-builder types on the transaction's connection.
' Callers fill Col with the key and name before calling Insert, Modify, Remove or ListKey, and
' ListKey loads the matching row back into Col through Record_Load. List fills the inherited _Data
' set and resets Col, while Lista returns typed records instead. The public operations catch
' failures, log them with Save_Msg and store the text in _MsgError, reporting False or Nothing
' rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Microsoft.VisualBasic
Imports WELVAVEX.MENSAJES

Public Class TSubCategoriaProv
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every operation: its key fields drive the WHERE clauses and it
    ''' receives loaded rows, so replacing it through Col changes what later calls act on.
    ''' </summary>
    Private _Cols As New TRegSubCategoriaProv

    Public Property Col() As TRegSubCategoriaProv
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSubCategoriaProv)
            _Cols = value
        End Set
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim sql As New TInsert(_Transaccion.Conexion)

            sql.Table = "SubCategoria_Proveedor"

            ' Any SubCategoria_Id the caller set is overwritten, and numbering restarts for each
            ' company and category pair. For example, with existing ids 1, 2 and 5 in that pair,
            ' the new row gets 6. After a successful insert, Col holds the new id.
            _Cols.SubCategoria_Id = GetNext_Identity()

            sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sql.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sql.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            sql.Into("SubCategoria_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp is the local time of the executing machine.
            sql.Into("SubCategoria_Prov_Fec_Actualizacion", New TValue(Now))

            If sql.Execute Then
                Return True
            Else
                ' On a failed execute the builder's message is both logged and kept in _MsgError
                ' for the caller.
                Save_Msg(Me, sql.MSG_Error, "Insert")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim sql As New TUpdate(_Transaccion.Conexion)


            sql.Table = "SubCategoria_Proveedor"

            ' Only the name and the timestamp are written, and the key columns serve solely as the
            ' filter, so Modify cannot move a subcategory to another category.
            sql.SetValue("SubCategoria_Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("SubCategoria_Prov_Fec_Actualizacion", New TValue(Now))

            ' Filters on the full composite key taken from Col, so the key must be set before
            ' calling.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            sql.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Modify")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            sql.Table = "SubCategoria_Proveedor"

            ' Only the key fields of Col matter here; Nombre is ignored.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            sql.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Remove")
                _MsgError = sql.MSG_Error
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
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Categoria_Id"))
            sql.Selected(New TField("A", "SubCategoria_Id"))
            sql.Selected(New TField("A", "SubCategoria_Nombre"))

            sql.From(New TFrom("SubCategoria_Proveedor", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            sql.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))


            ' ListKey returns False both when the query fails and when no row matches. Callers can
            ' tell these apart because _Eof is set to True and _MsgError to "No hay datos" only
            ' when no row matches.
            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so this result has to be the first table in
                    ' _Data.
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Emp_Id and Categoria_Id always filter. TipoFiltro then adds an exact id match for Codigo or
    ''' a Parecido pattern on the name for Nombre. Any other value lists every subcategory of that
    ''' category. The columns are aliased ID and Nombre.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "SubCategoria_Id", "ID"))
            sql.Selected(New TField("A", "SubCategoria_Nombre", "Nombre"))

            sql.From(New TFrom("SubCategoria_Proveedor", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            If Param.TipoFiltro = TParam.Codigo Then
                sql.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "SubCategoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            sql.OrdenBy(New TField("A", "SubCategoria_Nombre"), TipoOrden.Ascendente)

            If sql.Open Then
                ' Unlike ListKey, an empty result still returns True, and emptiness is reported
                ' only through _Eof.
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)

                _MsgError = ""
                ' List leaves the rows in _Data and does not load any of them into Col.
                _Cols.Initialize()

                Return True

            Else
                Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista applies the same filters as List but leaves _Data and _Eof untouched. It returns
    ''' records with only SubCategoria_Id and Nombre set. It returns an empty list when no rows
    ''' match and Nothing on any error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaProv)
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegSubCategoriaProv)

            sql.Selected(New TField("A", "SubCategoria_Id", "ID"))
            sql.Selected(New TField("A", "SubCategoria_Nombre", "Nombre"))

            sql.From(New TFrom("SubCategoria_Proveedor", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            If Param.TipoFiltro = TParam.Codigo Then
                sql.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "SubCategoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            sql.OrdenBy(New TField("A", "SubCategoria_Nombre"), TipoOrden.Ascendente)

            If sql.Open Then
                Resultado = (From DataRow In sql.Data.Rows
                         Select New TRegSubCategoriaProv With {
                         .SubCategoria_Id = DataRow("Id"),
                         .Nombre = DataRow("Nombre")}).ToList()
            Else
                ' Throwing sends the query failure through the Catch block, so it is logged and
                ' the function returns Nothing.
                Throw New Exception(sql.MSG_Error)
            End If

            Return Resultado

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the first table is read. The three key columns are assigned without a
    ''' null check, while a DBNull name becomes an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("SubCategoria_Nombre")), .Item("SubCategoria_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' The next id is the highest SubCategoria_Id within the same Emp_Id and Categoria_Id plus one,
    ''' so Col must already hold those two values.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As New TQuery(_Transaccion.Conexion)

        sql.Selected(New TMax(New TField("A", "SubCategoria_id"), "Maximo"))

        sql.From(New TFrom("SubCategoria_Proveedor", "A", True))
        sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))

        If sql.Open Then
            ' MAX over no rows yields DBNull, so the first subcategory of a category gets 1. A
            ' failed query raises an error instead.
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            ' This exception reaches Insert's Catch block, which logs it and makes Insert return
            ' False.
            Throw New Exception(sql.MSG_Error)
        End If
    End Function

End Class
