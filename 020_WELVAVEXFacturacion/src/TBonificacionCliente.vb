' Stores which clients belong to a bonus in table PV_Bonificacion_Cliente, where each row is keyed
' by Emp_id, Bonificacion_id and Cliente_id and also carries an update timestamp. The current key
' lives in _Cols (exposed as Col); Insert, Remove, Modify, ListKey and List read it, and ListKey
' refreshes it from the database. The wizard path runs under the shared _Transaccion:
' Asociar_Clientes_Wizard deletes every client of the bonus, then bulk-inserts clients picked from
' table Cliente by a ParamFilter, and commits or rolls back as one unit. Failures are logged
' through Save_Msg and copied to _MsgError, and most methods report them by returning False rather
' than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TBonificacionCliente
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Holds the key for single-row operations and for the wizard delete; ListKey and Record_Load
    ''' overwrite it, while List and a failed ListKey reset it through Initialize.
    ''' </summary>
    Private _Cols As New TRegBonificacionCliente

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegBonificacionCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBonificacionCliente)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes one row from the three key values in _Cols and stamps BC_Fec_Actualizacion with the
    ''' local time from Now, so the stored timestamp is the moment of insertion and not any value
    ''' held in _Cols.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim DSql As New TInsert(_Transaccion.Conexion)

            DSql.Table = "PV_Bonificacion_Cliente"
            DSql.Into("Emp_id", New TValue(_Cols.Emp_id))
            DSql.Into("Bonificacion_id", New TValue(_Cols.Bonificacion_id))
            DSql.Into("Cliente_id", New TValue(_Cols.Cliente_id))
            DSql.Into("BC_Fec_Actualizacion", New TValue(Now))

            If DSql.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DSql.MSG_Error, "Insert")
                _MsgError = DSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every column apart from the timestamp is part of the key, so a modification is done as a
    ''' delete of the _Cols key followed by a reinsert of the same key. Insert runs only when Remove
    ''' reports success; a failed delete leaves the row as it was.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Result As Boolean = Remove()
            If Result Then
                Return Insert()
            Else
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The filter uses all three key columns, so at most the one row for this client and bonus is
    ''' targeted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim DSql As New TDelete(_Transaccion.Conexion)

            DSql.Table = "PV_Bonificacion_Cliente"
            DSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            DSql.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            DSql.Where(New TField("Cliente_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If DSql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, DSql.MSG_Error, "Remove")
                _MsgError = DSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the exact key held in _Cols. When a row is found, the previous contents of _Data
    ''' are replaced with the result and Record_Load copies it back into _Cols. False can mean
    ''' either a query error or "No hay datos"; only the second case sets _Eof to True and clears
    ''' _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim QSql As New TQuery(_Transaccion.Conexion)

            QSql.Selected(New TField("A", "Emp_id"))
            QSql.Selected(New TField("A", "Bonificacion_id"))
            QSql.Selected(New TField("A", "Cliente_id"))
            QSql.From(New TFrom("PV_Bonificacion_Cliente", "A", True))

            QSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QSql.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))
            QSql.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_id))

            If QSql.Open Then
                If QSql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(QSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QSql.MSG_Error, "ListKey")
                _MsgError = QSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the Id and Nombre of each client linked to the bonus in _Cols. Table Cliente is joined
    ''' on both Emp_Id and Cliente_Id, so a link whose client does not exist in the same company is
    ''' left out.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim QSql As New TQuery(_Transaccion.Conexion)

            QSql.Selected(New TField("A", "Cliente_id", "Id"))
            QSql.Selected(New TField("B", "Cliente_Nombre", "Nombre"))

            QSql.From(New TFrom("PV_Bonificacion_Cliente", "A", True))
            QSql.From(New TFrom("Cliente", "B", True))

            QSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            QSql.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))

            QSql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            QSql.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_id"))

            If QSql.Open Then

                ' An empty result still returns True. For example, zero rows gives _Eof = True
                ' with an empty table in _Data, so callers must test _Eof and not the return
                ' value.
                _Eof = (QSql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(QSql.Data)
                _MsgError = ""
                ' The key in _Cols is cleared after listing, so a caller must reload it before
                ' calling Insert, Remove or the wizard.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, QSql.MSG_Error, "List")
                _MsgError = QSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike List, this filters by Param.Empresa and Param.Id instead of _Cols and does not touch
    ''' _Data. A query failure is thrown into the catch, so the caller receives Nothing, while an
    ''' empty list means the bonus has no clients.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegBonificacionCliente)
        Try
            Dim Res As New List(Of TRegBonificacionCliente)
            Dim QSql As New TQuery(_Transaccion.Conexion)
            QSql.Selected(New TField("A", "Cliente_id", "Id"))
            QSql.From(New TFrom("PV_Bonificacion_Cliente", "A", True))
            QSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            QSql.Where(New TField("A", "Bonificacion_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            If QSql.Open Then
                ' Only Cliente_id is filled in each record, taken from the column aliased as Id;
                ' the other fields keep their defaults.
                Res = (From A In QSql.Data.Rows.Cast(Of Object)() Select New TRegBonificacionCliente() With {.Cliente_id = A("Id")}).ToList()
            Else
                Throw New System.Exception(QSql.MSG_Error)
            End If
            Return Res
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the whole client set of one bonus. Delete_Clientes_Wizard reads Emp_id and
    ''' Bonificacion_id from _Cols, so both must be set first. The insert takes its company from
    ''' pParam.Empresa and its bonus from _Cols. The delete runs first so that re-added clients do
    ''' not duplicate existing keys, and a failure in either step throws, so RollBack also undoes
    ''' the delete.
    ''' </summary>
    Public Function Asociar_Clientes_Wizard(ByVal pParam As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Delete_Clientes_Wizard() Then
                Throw New System.Exception(_MsgError)
            End If
            If Not Clientes_Wizard_X_Tipo(pParam) Then
                Throw New System.Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row of the first table in _Data. The caller must make sure a row
    ''' exists, as ListKey does by checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Bonificacion_id = .Item("Bonificacion_id")
            _Cols.Cliente_id = .Item("Cliente_id")
        End With
    End Sub
    ''' <summary>
    ''' Always returns 1. Insert in this class builds its key from _Cols and does not call this
    ''' method.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        GetNext_Identity = 1
    End Function

    ''' <summary>
    ''' Builds a SELECT over table Cliente for Param.Empresa and uses it as the source of a single
    ''' INSERT ... SELECT, so one link row is written for each matching client. The result starts as
    ''' True and is set to False only in the catch.
    ''' </summary>
    Public Function Clientes_Wizard_X_Tipo(ByVal Param As ParamFilter) As Boolean
        Clientes_Wizard_X_Tipo = True

        Try
            Dim QSql As New TQuery(_Transaccion.Conexion)

            QSql.Selected(New TField("A", "Cliente_Id", "Id"))
            QSql.Selected(New TField("A", "Cliente_Nombre", "Nombre"))

            QSql.From(New TFrom("Cliente", "A", True))

            QSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.Clientes <> "Todos" Then
                QSql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(Param.Clientes))
            Else
                QSql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If

            ' A non-empty Filtro restricts Tipo_Id to that set. When it is empty, the condition
            ' becomes Tipo_Id <> the empty value instead.
            If Param.Filtro <> String.Empty Then
                QSql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.En, New TConjunto(Param.Filtro))
            Else
                QSql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Diferente, New TValue(Param.Filtro))
            End If


            Dim DSql As New TInsert(_Transaccion.Conexion)
            DSql.Table = "PV_Bonificacion_Cliente"

            ' The client query becomes the derived table tmp, and its Id alias feeds Cliente_Id in
            ' the insert. Nombre is selected but never written.
            DSql.From(New TFrom(QSql, "tmp"))

            DSql.Into("Emp_Id", New TValue(Param.Empresa))
            DSql.Into("Bonificacion_id", New TValue(_Cols.Bonificacion_id))
            DSql.Into("Cliente_Id", New TField("tmp", "Id"))
            DSql.Into("BC_Fec_Actualizacion", New TValue(Now))


            If Not DSql.Execute() Then
                Throw New Exception(DSql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Clientes_Wizard_X_Tipo = False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same client selection as Clientes_Wizard_X_Tipo, but takes the bonus from
    ''' Param.DocId instead of _Cols. It neither deletes existing links nor opens a transaction, so
    ''' the caller decides both.
    ''' </summary>
    Public Function Insert_Clientes_Wizard(ByVal Param As ParamFilter) As Boolean
        Insert_Clientes_Wizard = True

        Try
            Dim QSql As New TQuery(_Transaccion.Conexion)

            QSql.Selected(New TField("A", "Cliente_Id", "Id"))
            QSql.Selected(New TField("A", "Cliente_Nombre", "Nombre"))

            QSql.From(New TFrom("Cliente", "A", True))

            QSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.Clientes <> "Todos" Then
                QSql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(Param.Clientes))
            Else
                QSql.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Diferente, New TValue(0))
            End If

            If Param.Filtro <> String.Empty Then
                QSql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.En, New TConjunto(Param.Filtro))
            Else
                QSql.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Diferente, New TValue(Param.Filtro))
            End If


            Dim DSql As New TInsert(_Transaccion.Conexion)
            DSql.Table = "PV_Bonificacion_Cliente"

            DSql.From(New TFrom(QSql, "tmp"))

            DSql.Into("Emp_Id", New TValue(Param.Empresa))
            DSql.Into("Bonificacion_id", New TValue(Param.DocId))
            DSql.Into("Cliente_id", New TField("tmp", "Id"))
            DSql.Into("BC_Fec_Actualizacion", New TValue(Now))

            If Not DSql.Execute() Then
                Throw New Exception(DSql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert_Clientes_Wizard = False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every client of the bonus held in _Cols, because the filter has no Cliente_id
    ''' condition. Its only caller here is Asociar_Clientes_Wizard, inside that method's
    ''' transaction.
    ''' </summary>
    Private Function Delete_Clientes_Wizard() As Boolean

        Delete_Clientes_Wizard = True
        Try
            Dim DSql As New TDelete(_Transaccion.Conexion)

            DSql.Table = "PV_Bonificacion_Cliente"
            DSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            DSql.Where(New TField("Bonificacion_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bonificacion_id))

            If Not DSql.Execute Then
                Throw New System.Exception(DSql.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Delete_Clientes_Wizard")
            _MsgError = ex.Message
            Delete_Clientes_Wizard = False
        End Try

    End Function
End Class
