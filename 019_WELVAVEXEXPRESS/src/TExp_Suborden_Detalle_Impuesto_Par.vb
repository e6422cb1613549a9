' Reads and updates rows of the Exp_Suborden_Detalle_Impuesto_Par table through one column record
' held in _Cols. Callers set the key fields of Col before each call. ListKey filters on five keys
' and copies the first matching row back into Col through Record_Load. Lista returns every
' matching row as new records, and Modificar_DetImpCant writes Col's Impuesto_Cantidad to the rows
' matching the five keys. On failure each method returns False or Nothing and stores the message
' in _MsgError after passing it to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TExp_Suborden_Detalle_Impuesto_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record. It supplies the filter values for every query and update, and after a
    ''' successful ListKey it holds the loaded row.
    ''' </summary>
    Dim _Cols As TRegExp_Suborden_Detalle_Impuesto_Par

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExp_Suborden_Detalle_Impuesto_Par()
    End Sub

    ''' <summary>
    ''' Setting Col replaces the record that later calls filter on and load into, so a prepared
    ''' record can be handed in instead of filling fields one by one.
    ''' </summary>
    Public Property Col As TRegExp_Suborden_Detalle_Impuesto_Par
        Set(value As TRegExp_Suborden_Detalle_Impuesto_Par)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

    ''' <summary>
    ''' The filter uses Emp_Id, Suc_Id, Orden_Id, CC_Id and Articulo_Id together but not
    ''' Impuesto_Id. When several tax rows share those keys, only the first returned row reaches
    ''' Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q_Select As New TQuery(Me._Transaccion.Conexion)

            Q_Select.Selected(New TField("A", "Emp_Id"))
            Q_Select.Selected(New TField("A", "CC_Id"))
            Q_Select.Selected(New TField("A", "Orden_Id"))
            Q_Select.Selected(New TField("A", "Suc_Id"))
            Q_Select.Selected(New TField("A", "Articulo_Id"))
            Q_Select.Selected(New TField("A", "Impuesto_Id"))
            Q_Select.Selected(New TField("A", "Impuesto_Porc"))
            Q_Select.Selected(New TField("A", "Impuesto_Cantidad"))
            Q_Select.Selected(New TField("A", "Impuesto_Precio"))
            Q_Select.Selected(New TField("A", "Impuesto_Porc_Original"))
            Q_Select.Selected(New TField("A", "Impuesto_Porc_Exoneracion"))

            Q_Select.From(New TFrom("Exp_Suborden_Detalle_Impuesto_Par", "A", True))

            Q_Select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q_Select.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q_Select.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            Q_Select.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            Q_Select.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Q_Select.Open Then
                If Q_Select.RowCount > 0 Then
                    _Eof = False
                    Clear()

                    ' Record_Load reads row 0 of Tables(0), so the order matters: the result table
                    ' is added to _Data before Record_Load copies from it.
                    _Data.Tables.Add(Q_Select.Data)
                    Record_Load()
                    Return True

                Else
                    ' With no match, _Eof is set and Col is reset through Initialize. The key
                    ' values the caller supplied are therefore gone and must be set again before a
                    ' retry.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                'Guardar_Mensaje
                Save_Msg(Me, Q_Select.MSG_Error, "ListKey")
                ' The query error is logged and also kept in _MsgError, so a caller that gets
                ' False can read the reason.
                _MsgError = Q_Select.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ListKey, this filters only on Emp_Id, CC_Id and, when positive, Orden_Id. Suc_Id and
    ''' Articulo_Id in Col are ignored and Col itself is left unchanged.
    ''' </summary>
    Public Function Lista() As List(Of TRegExp_Suborden_Detalle_Impuesto_Par)
        Lista = Nothing
        Try
            Dim Q_Select As New TQuery(Me._Transaccion.Conexion)

            With Q_Select
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Impuesto_Id"))
                .Selected(New TField("A", "Impuesto_Porc"))
                .Selected(New TField("A", "Impuesto_Cantidad"))
                .Selected(New TField("A", "Impuesto_Precio"))

                .Selected(New TField("A", "Impuesto_Porc_Original"))
                .Selected(New TField("A", "Impuesto_Porc_Exoneracion"))

                .From(New TFrom("Exp_Suborden_Detalle_Impuesto_Par", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' An Orden_Id of zero or less drops the order filter. For example, Emp_Id 1, CC_Id
                ' 3 and Orden_Id 0 lists the rows of every order for company 1 and CC 3.
                If _Cols.Orden_Id > 0 Then
                    .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                End If

                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            End With

            If Q_Select.Open Then
                If Q_Select.Data.Rows.Count > 0 Then
                    ' Each data row becomes a new record whose fields are assigned from the row
                    ' cells by column name.
                    Return (From R
                            In Q_Select.Data.Rows
                        Select New TRegExp_Suborden_Detalle_Impuesto_Par With
                               {
                                   .Emp_Id = R("Emp_Id"),
                                   .Suc_Id = R("Suc_Id"),
                                   .Orden_Id = R("Orden_Id"),
                                   .CC_Id = R("CC_Id"),
                                   .Articulo_Id = R("Articulo_Id"),
                                   .Impuesto_Id = R("Impuesto_Id"),
                                   .Impuesto_Porc = R("Impuesto_Porc"),
                                   .Impuesto_Cantidad = R("Impuesto_Cantidad"),
                                   .Impuesto_Precio = R("Impuesto_Precio"),
                                   .Impuesto_Porc_Original = R("Impuesto_Porc_Original"),
                                   .Impuesto_Porc_Exoneracion = R("Impuesto_Porc_Exoneracion")
                               }).ToList
                Else
                    ' An empty list means the query ran and found nothing. Nothing, by contrast,
                    ' means the query or the mapping failed, with the reason in _MsgError.
                    Return New List(Of TRegExp_Suborden_Detalle_Impuesto_Par)
                End If
            Else
                ' Guardar_Mensaje
                Save_Msg(Me, Q_Select.MSG_Error, "Lista")
                _MsgError = Q_Select.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only Impuesto_Cantidad is written, taken from Col. Impuesto_Id is not in the filter, so
    ''' every tax row under the same five keys receives the same quantity.
    ''' </summary>
    Public Function Modificar_DetImpCant() As Boolean
        Try
            Dim _Update As New TUpdate(Me._Transaccion.Conexion)
            _Update.Table = "Exp_Suborden_Detalle_Impuesto_Par"
            _Update.SetValue("Impuesto_Cantidad", New TValue(_Cols.Impuesto_Cantidad))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Update.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            _Update.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If _Update.Execute() Then
                Return True
            Else
                'Guardar_Mensaje
                Save_Msg(Me, _Update.MSG_Error, "Modificar_Totales")
                _MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Guardar_Mensaje
            Save_Msg(Me, ex.Message, ex.Source)
            ' The message is kept for the caller, as in the other methods, and False is returned
            ' instead of letting the exception escape.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Record_Load resets Col and then copies row 0 of the first table in _Data, so it needs at
    ''' least one row. ListKey calls it only after checking that RowCount is above zero.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Impuesto_Id = .Item("Impuesto_Id")
            _Cols.Impuesto_Porc = .Item("Impuesto_Porc")
            _Cols.Impuesto_Cantidad = .Item("Impuesto_Cantidad")
            _Cols.Impuesto_Precio = .Item("Impuesto_Precio")

            _Cols.Impuesto_Porc_Original = .Item("Impuesto_Porc_Original")
            _Cols.Impuesto_Porc_Exoneracion = .Item("Impuesto_Porc_Exoneracion")
        End With
    End Sub


End Class
