' Maps rows of the Atributo_Detalle table to one TRegAtributoDetalle record held in Col, sending
' SQL through query-builder objects on the connection of the inherited _Transaccion. Insert,
' Modify and Remove take their values from Col, with Modify and Remove keyed on Col.Id. ListKey
' loads one row into the inherited _Data and copies it into Col through Record_Load. List fills
' _Data with an Id/Nombre result, and Lista returns the same rows as a list. These six methods
' catch failures, log them through Save_Msg and keep the text in _MsgError, returning False or
' Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TAtributoDetalle
    Inherits TManagerTable
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Shared by every method: it supplies the values written by Insert, Modify and Remove, and it
    ''' is the record that ListKey fills. Replacing it through Col changes which object is read and
    ''' filled.
    ''' </summary>
    Private _Cols As New TRegAtributoDetalle
    Public Property Col As TRegAtributoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAtributoDetalle)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes Atributo_Id and Nombre from Col and stamps Fec_Actualizacion with the current time.
    ''' The key column is not sent, because the database generates it.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim vSQL As New TInsert(_Transaccion.Conexion)
            vSQL.Table = "Atributo_Detalle"
            vSQL.Into("Atributo_Id", New TValue(_Cols.Atributo_Id))
            vSQL.Into("Nombre", New TValue(_Cols.Nombre))
            vSQL.Into("Fec_Actualizacion", New TValue(Now))
            If vSQL.Execute() Then
                Dim lsql = New TQuery(_Transaccion.Conexion)
                ' The new key is read back through @@IDENTITY on this connection. If that read
                ' fails, Insert still returns True and Col.Id keeps its previous value.
                lsql.Selected(New TField("@@IDENTITY"))
                If lsql.Open() Then
                    _Cols.Id = lsql.Data.Rows(0)(0)
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSQL.MSG_Error, "Insert")
                _MsgError = vSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites only Nombre and the timestamp on the row whose Atributo_Detalle_Id equals Col.Id.
    ''' Atributo_Id is never changed here, so a detail stays under its original attribute.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim vSQL As New TUpdate(_Transaccion.Conexion)
            vSQL.Table = "Atributo_Detalle"
            vSQL.SetValue("Nombre", New TValue(_Cols.Nombre))
            vSQL.SetValue("Fec_Actualizacion", New TValue(Now))
            vSQL.Where(New TField("Atributo_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If vSQL.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSQL.MSG_Error, "Modify")
                _MsgError = vSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletion is refused while any Articulo_Atributo_Detalle row still references Col.Id. That
    ''' refusal returns False with a message but is not logged through Save_Msg.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim lsql = New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("A", "Atributo_Detalle_Id"))
            lsql.From(New TFrom("Articulo_Atributo_Detalle", "A", True))
            lsql.Where(New TField("Atributo_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If lsql.Open() Then
                If lsql.RowCount > 0 Then
                    _MsgError = "Hay registros relacionados con el detalle, por tanto no se puede eliminar"
                    Return False
                End If
            Else
                ' A failed dependency check is thrown into the Catch below, so it is logged and
                ' the delete never runs.
                Throw New Exception(lsql.MSG_Error)
            End If
            Dim vSQL As New TDelete(_Transaccion.Conexion)
            vSQL.Table = "Atributo_Detalle"
            vSQL.Where(New TField("Atributo_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If vSQL.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSQL.MSG_Error, "Remove")
                _MsgError = vSQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On a match, Col is filled from the first row and _Eof becomes False. With no match, _Eof
    ''' becomes True and Col is reset. If the query fails, _Data and Col keep their previous
    ''' contents.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim vsql As New TQuery(_Transaccion.Conexion)
            vsql.Selected(New TField("A", "Atributo_Detalle_Id"))
            vsql.Selected(New TField("A", "Atributo_Id"))
            vsql.Selected(New TField("A", "Nombre"))
            vsql.From(New TFrom("Atributo_Detalle", "A", True))
            vsql.Where(New TField("Atributo_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If vsql.Open() Then
                If vsql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0), so this result must be the first table,
                    ' which is why Clear is called just before the add.
                    _Data.Tables.Add(vsql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vsql.MSG_Error, "ListKey")
                _MsgError = vsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param.Id has two uses: it always selects the parent Atributo whose Tipo_Orden picks the
    ''' sort, and it filters details only when TipoFiltro is Indice. If TipoFiltro is neither Nombre
    ''' nor Indice, no Where clause is added and details of every attribute are returned.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim lsql = New TQuery(_Transaccion.Conexion)
            Dim vTipo_Orden As String = ""

            lsql.Selected(New TField("A", "Tipo_Orden"))
            lsql.From(New TFrom("Atributo", "A", True))
            lsql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If lsql.Open() Then
                If lsql.RowCount > 0 Then
                    vTipo_Orden = lsql.Data.Rows(0)("Tipo_Orden")
                End If
            Else
                Throw New Exception(lsql.MSG_Error)
            End If
            ' The same builder is reused for the detail query once Clear has been called.
            lsql.Clear()

            lsql.Selected(New TField("A", "Atributo_Detalle_Id", "Id"))
            lsql.Selected(New TField("A", "Nombre", "Nombre"))
            lsql.From(New TFrom("Atributo_Detalle", "A", True))
            If Param.TipoFiltro = TParam.Nombre Then
                lsql.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Indice Then
                lsql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            ' Tipo_Orden "AU" sorts by Nombre and "MA" by Atributo_Id. Any other value, or a
            ' missing parent row, leaves the order to the database. For example, with "AU" and the
            ' Indice filter, an attribute's details come back sorted alphabetically by name.
            If vTipo_Orden = "MA" Then
                lsql.OrdenBy(New TField("A", "Atributo_Id"), TipoOrden.Ascendente)
            ElseIf vTipo_Orden = "AU" Then
                lsql.OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)
            End If
            If lsql.Open() Then
                ' An empty result still returns True, with only _Eof signalling it. Col is reset,
                ' so after List no record is current.
                _Eof = lsql.RowCount <= 0
                Clear()
                _Data.Tables.Add(lsql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lsql.MSG_Error, "List")
                _MsgError = lsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same two queries as List but builds new records carrying only Id and Nombre,
    ''' leaving Atributo_Id unset. It does not touch _Data, _Eof or Col. An empty result yields an
    ''' empty list, while a failure yields Nothing, so callers must tell the two apart.
    ''' </summary>
    Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegAtributoDetalle)
        Try
            Dim vLista As New List(Of TRegAtributoDetalle)
            Dim lsql = New TQuery(_Transaccion.Conexion)
            Dim vTipo_Orden As String = ""

            lsql.Selected(New TField("A", "Tipo_Orden"))
            lsql.From(New TFrom("Atributo", "A", True))
            lsql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If lsql.Open() Then
                If lsql.RowCount > 0 Then
                    vTipo_Orden = lsql.Data.Rows(0)("Tipo_Orden")
                End If
            Else
                Throw New Exception(lsql.MSG_Error)
            End If
            lsql.Clear()

            lsql.Selected(New TField("A", "Atributo_Detalle_Id", "Id"))
            lsql.Selected(New TField("A", "Nombre", "Nombre"))
            lsql.From(New TFrom("Atributo_Detalle", "A", True))
            If Param.TipoFiltro = TParam.Nombre Then
                lsql.Where(New TField("A", "Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Indice Then
                lsql.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            If vTipo_Orden = "MA" Then
                lsql.OrdenBy(New TField("A", "Atributo_Id"), TipoOrden.Ascendente)
            ElseIf vTipo_Orden = "AU" Then
                lsql.OrdenBy(New TField("A", "Nombre"), TipoOrden.Ascendente)
            End If
            If lsql.Open() Then
                If lsql.Data.Rows.Count > 0 Then
                    ' Reads the "Id" and "Nombre" aliases given to the selected columns above, not
                    ' the table's column names.
                    vLista = (From A In lsql.Data.Rows Select New TRegAtributoDetalle With {.Id = A("Id"), .Nombre = A("Nombre")}).ToList
                End If
                Return vLista
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, lsql.MSG_Error, "Lista")
                _MsgError = lsql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 regardless of input; Insert instead takes the new key from the database after the
    ''' row is written.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Expects _Data.Tables(0) to hold at least one row with the three columns ListKey selects;
    ''' ListKey calls it only after seeing RowCount &gt; 0. A null Nombre becomes an empty string,
    ''' while Id and Atributo_Id are copied without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Atributo_Detalle_Id")
            _Cols.Atributo_Id = .Item("Atributo_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nombre")), .Item("Nombre"), "")
        End With
    End Sub
End Class
