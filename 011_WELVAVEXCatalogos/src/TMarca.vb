' Maps rows of the Marca table, keyed by company id and brand id, to a TRegMarca record held in
' Col, and builds insert, update, delete and select statements with the AccesoDatos builders on
' the inherited _Transaccion connection. Callers fill Col before calling Insert, Modify, Remove or
' ListKey. ListKey loads the one matching row into _Data and then into Col through Record_Load,
' while List fills _Data with an Id/Nombre table and resets Col. Lista and Marca_ListaEcommerce
' return TRegMarca lists and leave _Data alone. The public data methods catch exceptions, log them
' with Save_Msg, store the text in _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoTablas

Public Class TMarca

#Region "Eventos"
    Inherits TManagerTable

    ''' <summary>
    ''' The current record serves two roles. Its key and name fields are the input that Insert,
    ''' Modify, Remove and ListKey read, and Record_Load writes its output back into it.
    ''' </summary>
    Private _Cols As TRegMarca = New TRegMarca



    ''' <summary>
    ''' Every statement below takes its connection from _Transaccion.Conexion, never from pConexion
    ''' directly.
    ''' </summary>
    Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the same instance that the methods read, so a caller edits Col's fields before a
    ''' write. The setter swaps in another object, and later loads then write into that new object.
    ''' </summary>
    Public Property Col As TRegMarca
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMarca)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Metodos"

    Public Overrides Function Insert() As Boolean

        Try
            Dim vInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)

            vInsert.Table = "Marca"
            ' The key is computed here and stored back in _Cols, so after a successful Insert
            ' Col.Marca_Id holds the new id and any id set by the caller is ignored.
            ' GetNext_Identity filters by _Cols.Emp_Id, so Emp_Id must be set first. If that call
            ' throws, the Catch returns False before anything is inserted.
            _Cols.Marca_Id = GetNext_Identity()
            vInsert.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            vInsert.Into("Marca_Id", New AccesoDatos.TValue(_Cols.Marca_Id))
            vInsert.Into("Marca_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            vInsert.Into("Marca_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            If vInsert.Execute Then
                Insert = True
            Else
                ' Builder failures are logged under the method name as source, while exceptions in
                ' the Catch use ex.Source.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vInsert.MSG_Error, "Insert")
                _MsgError = vInsert.MSG_Error
                Insert = False
            End If

        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

        Try
            Dim vUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            vUpdate.Table = "Marca"
            ' Only the name and timestamp change. Emp_Id and Marca_Id stay untouched and only pick
            ' the row through the two Where conditions.
            vUpdate.SetValue("Marca_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            vUpdate.SetValue("Marca_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            vUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            vUpdate.Where(New AccesoDatos.TField("Marca_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Marca_Id))

            If vUpdate.Execute Then
                Modify = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vUpdate.MSG_Error, "Modify")
                _MsgError = vUpdate.MSG_Error
                Modify = False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try
            Dim vDelete As New AccesoDatos.TDelete(_Transaccion.Conexion)

            ' Only Col's Emp_Id and Marca_Id are read, so a caller needs just the key pair to
            ' delete a brand.
            vDelete.Table = "Marca"
            vDelete.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            vDelete.Where(New AccesoDatos.TField("Marca_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Marca_Id))

            If vDelete.Execute Then
                Remove = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vDelete.MSG_Error, "Remove")
                _MsgError = vDelete.MSG_Error
                Remove = False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean

        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' These column names are the ones Record_Load reads with Item, so renaming or aliasing
            ' them here would break Record_Load.
            vQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Id"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Nombre"))
            vQuery.From(New AccesoDatos.TFrom("Marca", "A", True))
            vQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            vQuery.Where(New AccesoDatos.TField("Marca_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Marca_Id))
            'Listar registro
            If vQuery.Open Then
                If vQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0). That is why the result is added after
                    ' Clear, and only when RowCount > 0 guarantees a first row exists.
                    Clear()
                    _Data.Tables.Add(vQuery.Data)

                    Record_Load()
                    ListKey = True
                Else
                    ' A missed lookup returns False without logging and clears Col, including the
                    ' key the caller just searched with.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "ListKey")
                _MsgError = vQuery.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Every listing is limited to Param.Empresa. TipoFiltro adds either an exact match on Id or a
    ''' Parecido match on Nombre. Any other TipoFiltro value lists all the company's brands, sorted
    ''' by name, with the columns aliased Id and Nombre.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Id", "Id"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Nombre", "Nombre"))
            vQuery.From(New AccesoDatos.TFrom("Marca", "A", True))
            vQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

            'Tipo de Filtro
            If Param.TipoFiltro = TParam.Id Then 'id
                vQuery.Where(New AccesoDatos.TField("A", "Marca_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then 'Nombre
                vQuery.Where(New AccesoDatos.TField("A", "Marca_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            vQuery.OrdenBy(New AccesoDatos.TField("A", "Marca_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            'Listar registro
            If vQuery.Open Then
                ' An empty result still returns True, and only _Eof marks that there were no rows.
                ' Col is reset so it no longer describes a row from an earlier ListKey.
                _Eof = vQuery.RowCount <= 0
                Clear()
                _Data.Tables.Add(vQuery.Data)
                _MsgError = ""
                _Cols.Initialize()

                List = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "List")
                _MsgError = vQuery.MSG_Error
                List = False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns the rows as objects without touching _Data or _Eof.
    ''' Only Marca_Id and Nombre are filled in, so Emp_Id keeps the value TRegMarca gives a new
    ''' instance. Zero rows returns an empty list. A failed query is thrown into the Catch, so the
    ''' caller gets Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegMarca)
        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim iListMarcas As New List(Of TRegMarca)

            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Id", "Id"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Nombre", "Nombre"))
            vQuery.From(New AccesoDatos.TFrom("Marca", "A", True))
            vQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

            'Tipo de Filtro
            If Param.TipoFiltro = TParam.Id Then 'id
                vQuery.Where(New AccesoDatos.TField("A", "Marca_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then 'Nombre
                vQuery.Where(New AccesoDatos.TField("A", "Marca_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            vQuery.OrdenBy(New AccesoDatos.TField("A", "Marca_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            'Listar registro
            If vQuery.Open Then
                ' Reads the columns by the aliases Id and Nombre given in the Selected calls
                ' above.
                iListMarcas = (From A In vQuery.Data.Rows
                               Select New TRegMarca With {.Marca_Id = A("Id"),
                                                       .Nombre = A("Nombre")}).ToList
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If

            Return iListMarcas

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table, so the caller must add a non-empty result
    ''' first, as ListKey does. A NULL Marca_Nombre becomes an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Marca_Id = .Item("Marca_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Marca_Nombre")), .Item("Marca_Nombre"), "")
        End With

    End Sub

    ''' <summary>
    ''' Computes MAX(Marca_id) + 1 within the current company. For example, if the company's highest
    ''' id is 7, this returns 8. A company with no brands yields DBNull and gets 1, so ids are
    ''' numbered separately per company.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        vQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Marca_id"), "Maximo"))
        vQuery.From(New AccesoDatos.TFrom("Marca", "A", True))
        vQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))

        If vQuery.Open Then
            If IsDBNull(vQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return CLng(vQuery.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            ' If the query fails, an error is raised so that Insert logs it and returns False.
            Throw New Exception(vQuery.MSG_Error)
        End If

    End Function

#Region "Catalogos"

#Region "Marca"

    ''' <summary>
    ''' Lists every brand of pEmp_Id with no extra filter. Unlike Lista, it also fills Emp_Id on
    ''' each record.
    ''' </summary>
    Public Function Marca_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegMarca)

        Try
            Dim vQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim iListMarcas As New List(Of TRegMarca)

            vQuery.Selected(New AccesoDatos.TField("A", "Emp_Id", "EmpId"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Id", "Id"))
            vQuery.Selected(New AccesoDatos.TField("A", "Marca_Nombre", "Nombre"))
            vQuery.From(New AccesoDatos.TFrom("Marca", "A", True))
            vQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_Id))

            'Listar registro
            If vQuery.Open Then
                ' With zero rows the list created above stays empty and is returned as is.
                If vQuery.RowCount > 0 Then
                    iListMarcas = (From A In vQuery.Data.Rows
                                   Select New TRegMarca With {.Emp_Id = A("EmpId"),
                                                           .Marca_Id = A("Id"),
                                                           .Nombre = A("Nombre")}).ToList
                End If
            Else
                ' A failed query is logged, sets _MsgError and returns Nothing. Zero rows returns
                ' an empty list. There is no ORDER BY, so the order is whatever the database
                ' returns.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vQuery.MSG_Error, "Marca_ListaEcommerce")
                _MsgError = vQuery.MSG_Error
                iListMarcas = Nothing
            End If

            Return iListMarcas

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


#End Region

#End Region

#End Region

End Class
