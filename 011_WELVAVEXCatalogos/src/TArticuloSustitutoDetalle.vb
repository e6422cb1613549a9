' Manages rows of Articulo_Sustituto_Detalle, which ties an article (Articulo_Id) to a substitute
' group (Sustituto_Id) within a company (Emp_Id) and carries a Sustituto_Tipo. Each method builds
' a TInsert, TUpdate, TDelete or TQuery on the connection of the inherited transaction. The shared
' _Cols record supplies the key for writes, ValidarRegistro and ListKey, and ListKey also fills it
' back. Errors are not thrown to the caller: they are kept in _MsgError, often also passed to
' Save_Msg, and the method returns False or Nothing. List and ListKey leave their rows in the
' inherited _Data set, while both Lista overloads and Lista_Grupos return typed lists.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TArticuloSustitutoDetalle
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method. It is the input key for Insert, Modify, Remove,
    ''' ListKey, ValidarRegistro and Insertar. Record_Load overwrites it, and Initialize is called
    ''' on it when ListKey finds no row and after List succeeds, so callers must set it again before
    ''' the next write.
    ''' </summary>
    Private _Cols As New TRegArticuloSustitutoDetalle

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record object itself, so later calls read the caller's instance
    ''' directly.
    ''' </summary>
    Public Property Col() As TRegArticuloSustitutoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloSustitutoDetalle)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the three key columns and the type, and stamps Sustituto_Fec_Actualizacion with the
    ''' local time from Now. Unlike Insertar, it does no duplicate check first.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New TInsert(_Transaccion.Conexion)

            Ins.Table = "Articulo_Sustituto_Detalle"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            Ins.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Ins.Into("Sustituto_Fec_Actualizacion", New TValue(Now))
            Ins.Into("Sustituto_Tipo", New TValue(_Cols.Sustituto_Tipo))

            ' In a single-line If, everything after Else, up to the end of the line, belongs to
            ' the Else branch. So Save_Msg, the _MsgError assignment and Return False all run only
            ' when Execute fails.
            If Ins.Execute Then Return True Else Save_Msg(Me, Ins.MSG_Error, "Insert") : _MsgError = Ins.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Sustituto_Tipo and the update timestamp change. The three key columns are used solely
    ''' as filters, so moving a row to another article or group means calling Remove and then
    ''' Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(_Transaccion.Conexion)

            Upd.Table = "Articulo_Sustituto_Detalle"

            Upd.SetValue("Sustituto_Tipo", New TValue(_Cols.Sustituto_Tipo))
            Upd.SetValue("Sustituto_Fec_Actualizacion", New TValue(Now))

            ' The filters use the whole key from _Cols. If any of the three values is stale, no
            ' row matches.
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Upd.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Upd.Execute Then Return True Else Save_Msg(Me, Upd.MSG_Error, "Modify") : _MsgError = Upd.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the three key columns only. Sustituto_Tipo in _Cols plays no part in choosing the
    ''' row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)

            Del.Table = "Articulo_Sustituto_Detalle"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Del.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Del.Execute Then Return True Else Save_Msg(Me, Del.MSG_Error, "Remove") : _MsgError = Del.MSG_Error : Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for the key held in _Cols. On a hit, Record_Load copies Emp_Id,
    ''' Sustituto_Id and Articulo_Id from it back into _Cols and the call returns True.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Sustituto_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("A", "Sustituto_Tipo", "Tipo"))


            Qry.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Qry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new result has to be the first
                    ' table in the set after this Clear.
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()
                    Return True
                Else
                    ' A query that succeeds but finds no row still returns False. Callers can tell
                    ' this case from a query failure only by _Eof being True and by the "No hay
                    ' datos" text.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the detail rows (A) to Articulo_Info (B) on company and article, so each row gets the
    ''' article name. It filters by Param.Empresa and by Param.Id taken as the group. The result is
    ''' left in _Data with the columns ID, Nombre and Tipo.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("B", "Articulo_Id", "ID"))
            Qry.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Sustituto_Tipo", "Tipo"))

            Qry.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))
            Qry.From(New TFrom("Articulo_Info", "B", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Qry.Open Then
                'Si trajo resultados pobla la Tabla sino limpia la tabla
                If Qry.RowCount > 0 Then _Eof = False Else _Eof = True

                ' Unlike ListKey, this returns True even with zero rows; only _Eof shows that the
                ' table is empty.
                Clear()
                _Data.Tables.Add(Qry.Data)

                _MsgError = ""
                ' The listed rows are not loaded into _Cols, so it is reset rather than left
                ' holding an earlier key.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lista de artículos sustitutos por empresa  
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloSustitutoDetalle)
        ' Runs the same joined query as List but maps each row to a new record. For example, a row
        ' with ID "A01", Nombre "Tornillo" and Tipo "1" yields Articulo_Id "A01", Articulo_Nombre
        ' "Tornillo" and Sustituto_Tipo "1". No matching rows gives an empty list. A failure gives
        ' Nothing, including when CStr meets a DBNull value in any column.
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Dim registros As New List(Of TRegArticuloSustitutoDetalle)
            Qry.Selected(New TField("B", "Articulo_Id", "ID"))
            Qry.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Sustituto_Tipo", "Tipo"))

            Qry.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))
            Qry.From(New TFrom("Articulo_Info", "B", True))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If Qry.Open Then
                registros = (From r In Qry.Data.Rows
                        Select New TRegArticuloSustitutoDetalle() With {
                            .Articulo_Id = CStr(r("ID")),
                            .Articulo_Nombre = CStr(r("Nombre")),
                            .Sustituto_Tipo = CStr(r("Tipo"))}).ToList()
            Else
                ' Throwing sends the query error into the Catch below, which stores the message in
                ' _MsgError and returns Nothing. This overload does not call Save_Msg.
                Throw New Exception(Qry.MSG_Error)
            End If
            Return registros
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the groups the given article belongs to within Param.Empresa. Each returned record has
    ''' only Sustituto_Id set. If Articulo is Nothing, reading its Articulo_Id throws inside the Try
    ''' and the call returns Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter, ByVal Articulo As TRegArticulo) As List(Of TRegArticuloSustitutoDetalle)
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Dim registros As New List(Of TRegArticuloSustitutoDetalle)
            Qry.Selected(New TField("A", "Sustituto_Id", "ID"))

            Qry.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))

            Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Articulo.Articulo_Id))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Qry.Open Then
                registros = (From r In Qry.Data.Rows
                        Select New TRegArticuloSustitutoDetalle() With {
                            .Sustituto_Id = CInt(r("ID"))}).ToList()
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return registros
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the key in _Cols is free. A clash counts only when the detail row's group
    ''' also exists in Articulo_Sustituto for the same company, through the two column-to-column
    ''' filters. It has no Try block, so an exception reaches the caller; Insertar catches it.
    ''' </summary>
    Public Function ValidarRegistro(ByVal Tipo As String) As Boolean
        Dim Consulta As New TQuery(_Transaccion.Conexion)

        Consulta.Selected(New TField("A", "Emp_Id"))
        Consulta.Selected(New TField("A", "Sustituto_Id"))
        Consulta.Selected(New TField("A", "Articulo_Id"))


        Consulta.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))
        Consulta.From(New TFrom("Articulo_Sustituto", "B", True))

        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Consulta.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        Consulta.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Consulta.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Sustituto_Id"))

        If Consulta.Open Then
            If Consulta.RowCount > 0 Then
                ' Finding the row means inserting it would repeat the key, so the call answers
                ' False and sets a message for the user.
                _MsgError = "El artículo ya se encuentra en la lista que corresponde al mismo tipo."
                Return False
            End If
        Else
            Save_Msg(Me, Consulta.MSG_Error, "ValidarRegistro")
            _MsgError = Consulta.MSG_Error
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs ValidarRegistro first and inserts only when it returns True. When validation fails,
    ''' _MsgError already holds the reason set there, and the method simply returns False.
    ''' </summary>
    Public Function Insertar(ByVal pTipo As String) As Boolean
        Try
            If ValidarRegistro(pTipo) = True Then
                Dim Ins As New TInsert(_Transaccion.Conexion)

                Ins.Table = "Articulo_Sustituto_Detalle"
                Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Ins.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
                Ins.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                Ins.Into("Sustituto_Tipo", New TValue(_Cols.Sustituto_Tipo))
                Ins.Into("Sustituto_Fec_Actualizacion", New TValue(Now))

                If Ins.Execute Then
                    Return True
                Else
                    ' The error is logged under the label "Insert", the same label Insert uses, so
                    ' log entries from the two methods look alike.
                    Save_Msg(Me, Ins.MSG_Error, "Insert")
                    _MsgError = Ins.MSG_Error
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Solo para consultas
    ''' </summary>
    Public Function Lista_Grupos(ByVal pArticulo As TRegArticulo) As List(Of TRegArticuloSustitutoDetalle)
        ' Takes the company and article from pArticulo, not from _Cols. It lists each group the
        ' article is in, together with its type and the group's Sustituto_Nombre from
        ' Articulo_Sustituto. Returns Nothing on failure, after calling Save_Msg.
        Try
            Dim Consulta As New TQuery(_Transaccion.Conexion)
            Dim lista As New List(Of TRegArticuloSustitutoDetalle)

            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Sustituto_Id"))
            Consulta.Selected(New TField("A", "Articulo_Id"))
            Consulta.Selected(New TField("A", "Sustituto_Tipo"))
            Consulta.Selected(New TField("B", "Sustituto_Nombre"))

            Consulta.From(New TFrom("Articulo_Sustituto_Detalle", "A", True))
            Consulta.From(New TFrom("Articulo_Sustituto", "B", True))

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pArticulo.Emp_Id))
            Consulta.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo.Articulo_Id))
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Consulta.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Sustituto_Id"))

            If Consulta.Open Then
                lista = (From r In Consulta.Data.Rows
                        Select New TRegArticuloSustitutoDetalle() With {
                            .Sustituto_Id = CInt(r("Sustituto_Id")),
                            .Articulo_Id = CStr(r("Articulo_Id")),
                            .Sustituto_Tipo = CStr(r("Sustituto_Tipo")),
                            .Sustituto_Nombre = CStr(r("Sustituto_Nombre"))
                        }).ToList()
            Else
                Throw New Exception(Consulta.MSG_Error)
            End If
            Return lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Called from ListKey only after RowCount &gt; 0, so Rows(0) exists. Initialize runs first,
    ''' and then only the three key columns are copied from the row into _Cols.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Sustituto_Id = CInt(.Item("Sustituto_Id"))
            _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1. The keys for this table come from the caller through Col, and no
    ''' method in this class calls this function.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
