' Maps the Eco_Atributo_Detalle table onto one current record held in Col, and inserts, updates,
' deletes and looks up rows through the inherited transaction's connection. Insert, Modify, Remove
' and ListKey act on that single record, keyed by Col.Id. List loads many rows into the inherited
' data set, while Lista returns them as a new list of records. Failures inside these data methods
' are logged through MENSAJES and kept in _MsgError, and the methods return False or Nothing
' instead of throwing. ListKey relies on Record_Load to copy the loaded row back into Col, so
' Col.Id must be set before ListKey is called.
Imports WELVAVEX.AccesoTablas

Public Class TEcoAtributoDetalle
    Inherits TManagerTable
    ''' <summary>
    ''' The current record that every data method reads from or writes into; the Col setter swaps it
    ''' for a different instance.
    ''' </summary>
    Private _Cols As New TRegEcoAtributoDetalle

    ''' <summary>
    ''' The data methods build every command on _Transaccion.Conexion, which this class inherits
    ''' rather than declares.
    ''' </summary>
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The getter hands out the same instance the data methods use, so a caller's edits to Col are
    ''' exactly what Insert and Modify write.
    ''' </summary>
    Public Property Col() As TRegEcoAtributoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoAtributoDetalle)
            _Cols = value
        End Set
    End Property
#Region " Mantenimiento standar "

    ''' <summary>
    ''' Sends Atributo_Id and Nombre from Col and stamps Fec_Actualizacion with the current local
    ''' time; the key column is not sent, and the identity read below fills Col.Id.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim cmd As New AccesoDatos.TInsert(_Transaccion.Conexion)
            cmd.Table = "Eco_Atributo_Detalle"
            cmd.Into("Atributo_Id", New AccesoDatos.TValue(_Cols.Atributo_Id))
            cmd.Into("Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            cmd.Into("Fec_Actualizacion", New AccesoDatos.TValue(Now))
            If cmd.Execute Then
                Dim ConsQ As New AccesoDatos.TQuery(_Transaccion.Conexion)
                ' Reads this connection's latest identity value so Id holds the new row's key. Insert
                ' still returns True if this read fails, and Id then keeps its previous value.
                ConsQ.Selected(New AccesoDatos.TField("@@IDENTITY"))
                If ConsQ.Open Then _Cols.Id = ConsQ.Data.Rows(0)(0)
                Return True
            Else
                MENSAJES.Save_Msg(Me, cmd.MSG_Error, "Insert")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only Nombre and the timestamp of the row whose key is Col.Id; a changed
    ''' Col.Atributo_Id is not written.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim cmd As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            cmd.Table = "Eco_Atributo_Detalle"
            cmd.SetValue("Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            cmd.SetValue("Fec_Actualizacion", New AccesoDatos.TValue(Now))
            cmd.Where(New AccesoDatos.TField("Atributo_Detalle_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If cmd.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, cmd.MSG_Error, "Modify")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refuses to delete while Eco_Articulo_Atributo_Detalle still has rows pointing at Col.Id.
    ''' That refusal returns False with a message in _MsgError and is not logged through MENSAJES.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim cmdQ As New AccesoDatos.TQuery(_Transaccion.Conexion)
            cmdQ.Selected(New AccesoDatos.TField("A", "Atributo_Detalle_Id"))
            cmdQ.From(New AccesoDatos.TFrom("Eco_Articulo_Atributo_Detalle", "A"))
            cmdQ.Where(New AccesoDatos.TField("Atributo_Detalle_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If cmdQ.Open() Then
                If cmdQ.RowCount > 0 Then
                    _MsgError = "Hay registros relacionados con el detalle, por tanto no se puede eliminar"
                    Return False
                End If
            Else
                ' Throwing sends a failed check query into the Catch below, so it is logged and
                ' nothing is deleted.
                Throw New Exception(cmdQ.MSG_Error)
            End If

            Dim cmd As New AccesoDatos.TDelete(_Transaccion.Conexion)
            cmd.Table = "Eco_Atributo_Detalle"
            cmd.Where(New AccesoDatos.TField("Atributo_Detalle_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If cmd.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, cmd.MSG_Error, "Remove")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row whose key is Col.Id and, through Record_Load, overwrites Col with its
    ''' stored values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim cmd As New AccesoDatos.TQuery(_Transaccion.Conexion)
            cmd.Selected(New AccesoDatos.TField("A", "Atributo_Detalle_Id"))
            cmd.Selected(New AccesoDatos.TField("A", "Atributo_Id"))
            cmd.Selected(New AccesoDatos.TField("A", "Nombre"))
            cmd.From(New AccesoDatos.TFrom("Eco_Atributo_Detalle", "A"))
            cmd.Where(New AccesoDatos.TField("Atributo_Detalle_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Id))
            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs and the query result is
                    ' added before that call.
                    Me.Clear()
                    _Data.Tables.Add(cmd.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resetting Col on a missing key keeps values of a previously loaded record
                    ' from being taken for this Id.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, cmd.MSG_Error, "ListKey")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region " Listar "

    ''' <summary>
    ''' Reads the Tipo_Orden of the attribute whose Atributo_Id is Param.Id to choose the sort
    ''' order, then lists detail rows with the columns aliased Id and Nombre.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim sw As String = ""
            Dim ConsQ As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ConsQ.Selected(New AccesoDatos.TField("A", "Tipo_Orden"))
            ConsQ.From(New AccesoDatos.TFrom("Eco_Atributo", "A"))
            ConsQ.Where(New AccesoDatos.TField("A", "Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            If ConsQ.Open() Then
                If ConsQ.RowCount > 0 Then
                    ' If no attribute matches Param.Id, sw stays empty and the list is returned
                    ' unsorted.
                    sw = ConsQ.Data.Rows(0).Item("Tipo_Orden")
                End If
            Else
                Throw New Exception(ConsQ.MSG_Error)
            End If

            ConsQ.Clear()
            ConsQ.Selected(New AccesoDatos.TField("A", "Atributo_Detalle_Id", "Id"))
            ConsQ.Selected(New AccesoDatos.TField("A", "Nombre", "Nombre"))
            ConsQ.From(New AccesoDatos.TFrom("Eco_Atributo_Detalle", "A"))
            ' A Nombre filter uses the Parecido operator on the name. An Id filter treats Param.Id
            ' as an Atributo_Id, selecting every detail of that attribute. Any other TipoFiltro
            ' adds no filter, so the whole table is listed.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                ConsQ.Where(New AccesoDatos.TField("A", "Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                ConsQ.Where(New AccesoDatos.TField("A", "Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            End If

            ' "MA" sorts by Atributo_Id and "AU" by Nombre; any other value adds no ORDER BY. For
            ' example, an Id filter with Tipo_Orden "AU" lists that attribute's details by name.
            If sw = "MA" Then
                ConsQ.OrdenBy(New AccesoDatos.TField("A", "Atributo_Id"))
            ElseIf sw = "AU" Then
                ConsQ.OrdenBy(New AccesoDatos.TField("A", "Nombre"))
            End If

            If ConsQ.Open() Then
                ' An empty result still returns True; callers learn of it through _Eof. Col is
                ' reset because a list leaves no single current record.
                _Eof = (ConsQ.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(ConsQ.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, ConsQ.MSG_Error, "List")
                _MsgError = ConsQ.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same two queries as List but returns records holding only Id and Nombre;
    ''' Atributo_Id stays unset. Zero rows give an empty list, a failure gives Nothing, and _Data
    ''' and _Eof are left untouched.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegEcoAtributoDetalle)
        Try
            Dim Lst As New List(Of TRegEcoAtributoDetalle)
            Dim sw As String = ""
            Dim ConsQ As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ConsQ.Selected(New AccesoDatos.TField("A", "Tipo_Orden"))
            ConsQ.From(New AccesoDatos.TFrom("Eco_Atributo", "A"))
            ConsQ.Where(New AccesoDatos.TField("A", "Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            If ConsQ.Open() Then
                If ConsQ.RowCount > 0 Then
                    sw = ConsQ.Data.Rows(0).Item("Tipo_Orden")
                End If
            Else
                Throw New Exception(ConsQ.MSG_Error)
            End If

            ConsQ.Clear()
            ConsQ.Selected(New AccesoDatos.TField("A", "Atributo_Detalle_Id", "Id"))
            ConsQ.Selected(New AccesoDatos.TField("A", "Nombre", "Nombre"))
            ConsQ.From(New AccesoDatos.TFrom("Eco_Atributo_Detalle", "A"))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                ConsQ.Where(New AccesoDatos.TField("A", "Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                ConsQ.Where(New AccesoDatos.TField("A", "Atributo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            End If

            If sw = "MA" Then
                ConsQ.OrdenBy(New AccesoDatos.TField("A", "Atributo_Id"))
            ElseIf sw = "AU" Then
                ConsQ.OrdenBy(New AccesoDatos.TField("A", "Nombre"))
            End If

            If ConsQ.Open() Then
                If ConsQ.Data.Rows.Count > 0 Then
                    ' The row fields are read by the aliases Id and Nombre given in the Selected
                    ' calls above, not by the table's column names.
                    Lst = (From A In ConsQ.Data.Rows
                          Select New TRegEcoAtributoDetalle() With
                                 {
                                   .Id = A("Id"),
                                   .Nombre = A("Nombre")
                                 }).ToList
                End If
                Return Lst
            Else
                MENSAJES.Save_Msg(Me, ConsQ.MSG_Error, "Lista")
                _MsgError = ConsQ.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns 0, and Insert takes the new key from the database identity value instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Copies only the first row of the first table into Col, so it needs at least one loaded row,
    ''' as ListKey checks first. A NULL Nombre becomes an empty string, while Id and Atributo_Id are
    ''' assigned as they come.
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
