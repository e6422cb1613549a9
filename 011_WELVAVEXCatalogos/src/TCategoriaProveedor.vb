' Maps rows of the Categoria_Proveedor table, keyed by company and category id, to and from the
' single TRegCategoriaProveedor record held in Col. Insert, Modify and Remove build a statement
' from that record's fields and run it on the current transaction's connection. ListKey loads one
' row back into the record, List fills the inherited data set with a filtered, ordered grid, and
' Lista returns the same rows as new records. Failures are logged through Save_Msg and their text
' is kept in _MsgError, so callers get False or Nothing instead of an exception.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TCategoriaProveedor
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Propiedades Privadas"
    ''' <summary>
    ''' Every statement reads its key and name from this record, and ListKey writes into it, so
    ''' replacing it through Col changes what the next call acts on.
    ''' </summary>
    Private _Cols As New TRegCategoriaProveedor
#End Region
#Region "Constructor"
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region
#Region "Propiedades"
    Public Property Col As TRegCategoriaProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCategoriaProveedor)
            _Cols = value
        End Set
    End Property
#End Region
#Region "Funciones Generales"
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sqlstr As New TInsert(_Transaccion.Conexion)
            ' GetNext_Identity numbers ids per company from the current maximum, so Emp_Id must be
            ' set first: if company 3 holds ids 1, 2 and 5, the new row gets 6. The id stays in
            ' the record even if the insert then fails.
            _Cols.Categoria_Id = GetNext_Identity()

            Sqlstr.Table = "Categoria_Proveedor"
            Sqlstr.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sqlstr.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            Sqlstr.Into("Categoria_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp comes from the local clock at call time, not from the record.
            Sqlstr.Into("Categoria_Fec_Actualizacion", New TValue(Now))

            If Sqlstr.Execute Then
                Return True
            Else
                Save_Msg(Me, Sqlstr.MSG_Error, "Insert")
                _MsgError = Sqlstr.MSG_Error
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
            Dim Sqlstr As New TUpdate(_Transaccion.Conexion)
            Sqlstr.Table = "Categoria_Proveedor"
            ' Only the name and timestamp change; Emp_Id and Categoria_Id serve solely as the key
            ' in the filter below.
            Sqlstr.SetValue("Categoria_Nombre", New TValue(_Cols.Nombre))
            Sqlstr.SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
            Sqlstr.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sqlstr.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            ' True reflects only that Execute succeeded, with no reference to how many rows
            ' matched the key.
            If Sqlstr.Execute Then
                Return True
            Else
                Save_Msg(Me, Sqlstr.MSG_Error, "Modify")
                _MsgError = Sqlstr.MSG_Error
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
            Dim Sqlstr As New TDelete(_Transaccion.Conexion)
            Sqlstr.Table = "Categoria_Proveedor"
            ' Both key columns filter the delete, so only the row or rows with this company and
            ' this id are removed.
            Sqlstr.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sqlstr.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            If Sqlstr.Execute Then
                Return True
            Else
                Save_Msg(Me, Sqlstr.MSG_Error, "Remove")
                _MsgError = Sqlstr.MSG_Error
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
            Dim Sqlstr As New TQuery(_Transaccion.Conexion)
            Sqlstr.Selected(New TField("A", "Emp_Id"))
            Sqlstr.Selected(New TField("A", "Categoria_Id"))
            Sqlstr.Selected(New TField("A", "Categoria_Nombre"))
            Sqlstr.From(New TFrom("Categoria_Proveedor", "A", True))
            Sqlstr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sqlstr.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            If Sqlstr.Open Then
                ' The data set is cleared and replaced only when rows come back; with no rows the
                ' record is reset to its initial values, so Col never keeps an earlier category.
                If Sqlstr.RowCount > 0 Then
                    _Eof = False : Clear()
                    _Data.Tables.Add(Sqlstr.Data) : Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Sqlstr.MSG_Error, "ListKey")
                _MsgError = Sqlstr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sqlstr As New TQuery(_Transaccion.Conexion)
            Sqlstr.Selected(New TField("A", "Categoria_Id", "Id"))
            Sqlstr.Selected(New TField("A", "Categoria_Nombre", "Nombre"))
            Sqlstr.From(New TFrom("Categoria_Proveedor", "A", True))
            Sqlstr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' TipoFiltro adds at most one filter: Id matches exactly, Nombre applies the Parecido
            ' operator to a TConjunto of the name, and any other value lists every category of the
            ' company.
            If Param.TipoFiltro = TParam.Id Then
                Sqlstr.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                If Param.TipoFiltro = TParam.Nombre Then
                    Sqlstr.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
            End If
            Sqlstr.OrdenBy(New TField("A", "Categoria_Id"), TipoOrden.Ascendente)
            If Sqlstr.Open Then
                ' An empty result still counts as success: the method returns True with _Eof set
                ' and an empty table.
                _Eof = If(Sqlstr.RowCount > 0, False, True)
                Clear() : _Data.Tables.Add(Sqlstr.Data)
                ' The record is reset, so after List, Col reflects none of the listed rows.
                _MsgError = "" : _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Sqlstr.MSG_Error, "List")
                _MsgError = Sqlstr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Funciones Particulares"
    ''' <summary>
    ''' Runs the same query as List but leaves _Data and _Eof untouched. Each row becomes a new
    ''' record carrying only Categoria_Id and Nombre from the Id and Nombre aliases. An empty result
    ''' gives an empty list, and a failure gives Nothing.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegCategoriaProveedor)
        Try
            Dim Sqlstr As New TQuery(_Transaccion.Conexion)
            Dim Result As New List(Of TRegCategoriaProveedor)
            Sqlstr.Selected(New TField("A", "Categoria_Id", "Id"))
            Sqlstr.Selected(New TField("A", "Categoria_Nombre", "Nombre"))
            Sqlstr.From(New TFrom("Categoria_Proveedor", "A", True))
            Sqlstr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sqlstr.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                If Param.TipoFiltro = TParam.Nombre Then
                    Sqlstr.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
            End If
            Sqlstr.OrdenBy(New TField("A", "Categoria_Id"), TipoOrden.Ascendente)
            If Sqlstr.Open Then
                Result = (From DtRow In Sqlstr.Data.Rows
                                    Select New TRegCategoriaProveedor With {.Categoria_Id = DtRow("Id"),
                                            .Nombre = DtRow("Nombre")
                                            }).ToList()
            Else
                ' Throwing sends the query error through the Catch below, so it is logged and
                ' turned into Nothing.
                Throw New Exception(Sqlstr.MSG_Error)
            End If
            Return Result
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Reads row 0 of table 0, so it depends on the caller having cleared the data set and added a
    ''' table with at least one row, as ListKey does.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            ' A null name becomes an empty string, while the two key columns are assigned without
            ' a null check.
            _Cols.Nombre = CType(IIf(Not IsDBNull(.Item("Categoria_Nombre")), .Item("Categoria_Nombre"), ""), String)
        End With
    End Sub
    ''' <summary>
    ''' Takes MAX(Categoria_Id) over the given company only: a company with no rows yields DBNull
    ''' and gets 1, and a maximum of 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sqlstr As New TQuery(_Transaccion.Conexion)
        Sqlstr.Selected(New TMax(New TField("A", "Categoria_id"), "Maximo"))
        Sqlstr.From(New TFrom("Categoria_Proveedor", "A", True))
        Sqlstr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Sqlstr.Open Then
            If IsDBNull(Sqlstr.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sqlstr.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the other methods, this throws on failure; in Insert the Catch turns it into
            ' False.
            Throw New Exception(Sqlstr.MSG_Error)
        End If
    End Function
End Class
