' Maps rows of the Taller_Comentario table to the TRegTallerComentario record held in Col, and
' provides insert, update, delete and lookup through the TInsert, TUpdate, TDelete and TQuery
' builders on the transaction's connection. Callers fill the key fields of Col before each call,
' because every command reads both its filter and its values from that one record. The keys are
' Emp_Id, Taller_Id and Reparacion_Id, plus Comentario_Id except for inserts and the per-repair
' delete. On failure each method hands the message to Metodos.Save_Msg, copies it to _MsgError and
' returns False instead of throwing. Lookups put the query result into _Data, then either load its
' first row back into Col or reset Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas.Metodos
Imports WELVAVEX.AccesoTablas
Public Class TTallerComentario
    Inherits TManagerTable

    ''' <summary>
    ''' Shared by every method: it supplies the filter keys and the column values, and ListKey
    ''' overwrites it with the fetched row.
    ''' </summary>
    Private _Cols As New TRegTallerComentario
    Public Property Col() As TRegTallerComentario
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegTallerComentario)
            _Cols = Value
        End Set
    End Property

#Region " Metodos Generador "

    ''' <summary>
    ''' The connection goes to TManagerTable, and the methods here reach it through
    ''' _Transaccion.Conexion.
    ''' </summary>
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Inserts one comment, taking every column from Col except Comentario_Id, which
    ''' GetNext_Identity supplies; that number is not written back into Col. TC_Fec_Actualizacion is
    ''' stamped with the local clock.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Comando As New TInsert(Me._Transaccion.Conexion)
            Comando.Table = "Taller_Comentario"
            Comando.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Comando.Into("Taller_Id", New TValue(_Cols.Taller_Id))
            Comando.Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
            ' GetNext_Identity throws if its query fails, and the Catch below turns that into a
            ' False return carrying its message.
            Comando.Into("Comentario_Id", New TValue(GetNext_Identity))
            Comando.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Comando.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Comando.Into("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
            Comando.Into("Reparacion_Estado", New TValue(_Cols.Estado))
            Comando.Into("Comentario_Fecha", New TValue(_Cols.Fecha))
            Comando.Into("Comentario_Descripcion", New TValue(_Cols.Descripcion))
            Comando.Into("Comentario_Importancia", New TValue(_Cols.Importancia))
            Comando.Into("TC_Fec_Actualizacion", New TValue(Now))


            If Comando.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Comando.MSG_Error, "Insert")
                Me._MsgError = Comando.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the non-key columns of the row that matches all four keys in Col, so the keys
    ''' themselves cannot be changed here. Failures are logged under the label "Update".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Comando As New TUpdate(Me._Transaccion.Conexion)
            Comando.Table = "Taller_Comentario"

            Comando.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            Comando.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Comando.SetValue("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
            Comando.SetValue("Reparacion_Estado", New TValue(_Cols.Estado))
            Comando.SetValue("Comentario_Fecha", New TValue(_Cols.Fecha))
            Comando.SetValue("Comentario_Descripcion", New TValue(_Cols.Descripcion))
            Comando.SetValue("Comentario_Importancia", New TValue(_Cols.Importancia))
            Comando.SetValue("TC_Fec_Actualizacion", New TValue(Now))
            Comando.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comando.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            Comando.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            Comando.Where(New TField("Comentario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comentario_Id))

            If Comando.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Comando.MSG_Error, "Update")
                Me._MsgError = Comando.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single comment identified by all four keys. Quitar_Comentarios_Reparacion is the
    ''' variant that leaves Comentario_Id out of the filter.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Comando As New TDelete(Me._Transaccion.Conexion)

            Comando.Table = "Taller_Comentario"
            Comando.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comando.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            Comando.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            Comando.Where(New TField("Comentario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comentario_Id))

            If Comando.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Comando.MSG_Error, "Remove")
                Me._MsgError = Comando.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches one comment by its full key. On a hit it replaces _Data with the result and loads
    ''' row 0 into Col through Record_Load. On zero rows it sets _Eof, stores "No hay datos" and
    ''' returns False, so callers can tell "not found" apart from success only through _Eof or the
    ''' message.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim sQuery As New TQuery(Me._Transaccion.Conexion)
            sQuery.Selected(New TField("A", "Emp_Id"))
            sQuery.Selected(New TField("A", "Taller_Id"))
            sQuery.Selected(New TField("A", "Reparacion_Id"))
            sQuery.Selected(New TField("A", "Comentario_Id"))
            sQuery.Selected(New TField("A", "Suc_Id"))
            sQuery.Selected(New TField("A", "Usuario_Id"))
            sQuery.Selected(New TField("A", "Tecnico_Id"))
            sQuery.Selected(New TField("A", "Reparacion_Estado"))
            sQuery.Selected(New TField("A", "Comentario_Fecha"))
            sQuery.Selected(New TField("A", "Comentario_Descripcion"))
            sQuery.Selected(New TField("A", "Comentario_Importancia"))

            sQuery.From(New TFrom("Taller_Comentario", "A", True))
            sQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sQuery.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            sQuery.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            sQuery.Where(New TField("A", "Comentario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comentario_Id))


            If sQuery.Open Then
                If sQuery.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so Tables(0), which Record_Load
                    ' reads, is this result.
                    Me.Clear()
                    Me._Data.Tables.Add(sQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    ' Resetting Col means a missed lookup leaves no values from an earlier record
                    ' behind.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, sQuery.MSG_Error, "ListKey")
                Me._MsgError = sQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with matching rows. Param is not read; the filter is the same four keys from Col
    ''' as in ListKey. Unlike ListKey, zero rows still returns True, with _Eof set. Col is reset
    ''' rather than loaded, so callers read the rows from _Data.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim sQuery As New TQuery(Me._Transaccion.Conexion)
            sQuery.Selected(New TField("A", "Emp_Id"))
            sQuery.Selected(New TField("A", "Taller_Id"))
            sQuery.Selected(New TField("A", "Reparacion_Id"))
            sQuery.Selected(New TField("A", "Comentario_Id"))
            sQuery.Selected(New TField("A", "Suc_Id"))
            sQuery.Selected(New TField("A", "Usuario_Id"))
            sQuery.Selected(New TField("A", "Tecnico_Id"))
            sQuery.Selected(New TField("A", "Reparacion_Estado"))
            sQuery.Selected(New TField("A", "Comentario_Fecha"))
            sQuery.Selected(New TField("A", "Comentario_Descripcion"))
            sQuery.Selected(New TField("A", "Comentario_Importancia"))

            sQuery.From(New TFrom("Taller_Comentario", "A", True))
            sQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sQuery.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            sQuery.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            sQuery.Where(New TField("A", "Comentario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Comentario_Id))

            If sQuery.Open Then
                ' With 0 rows _Eof becomes True; with 3 rows it becomes False.
                _Eof = sQuery.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(sQuery.Data)
                ' The error text is cleared only on success, so a message from an earlier call
                ' does not linger after a good List.
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, sQuery.MSG_Error, "List")
                Me._MsgError = sQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Metodos Adicionales "
    ''' <summary>
    ''' Deletes every comment of one repair by filtering on Emp_Id, Taller_Id and Reparacion_Id
    ''' only; Col.Comentario_Id is ignored. Errors are logged under the label "Remove", the same
    ''' label Remove uses.
    ''' </summary>
    Public Function Quitar_Comentarios_Reparacion() As Boolean

        Try
            Dim Comando As New TDelete(Me._Transaccion.Conexion)
            Comando.Table = "Taller_Comentario"
            Comando.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comando.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            Comando.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))

            If Comando.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, Comando.MSG_Error, "Remove")
                Me._MsgError = Comando.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into Col. It needs at least one row, which ListKey
    ''' checks before calling it. Reparacion_Id is read as Long and the other ids as Integer. A
    ''' DBNull in any of these columns makes its conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that any field of the record not assigned below starts from its
        ' reset value.
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = CInt(.Item("Emp_Id"))
            Me._Cols.Taller_Id = CInt(.Item("Taller_Id"))
            Me._Cols.Reparacion_Id = CLng(.Item("Reparacion_Id"))
            Me._Cols.Comentario_Id = CInt(.Item("Comentario_Id"))
            Me._Cols.Suc_Id = CInt(.Item("Suc_Id"))
            Me._Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            Me._Cols.Tecnico_Id = CInt(.Item("Tecnico_Id"))
            Me._Cols.Estado = CInt(.Item("Reparacion_Estado"))
            Me._Cols.Fecha = CDate(.Item("Comentario_Fecha"))
            Me._Cols.Descripcion = CStr(.Item("Comentario_Descripcion"))
            Me._Cols.Importancia = CInt(.Item("Comentario_Importancia"))
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Gives the next Comentario_Id within one repair: MAX(Comentario_Id) over the rows that share
    ''' Col's Emp_Id, Taller_Id and Reparacion_Id, plus one. For example, existing ids 1, 2 and 5
    ''' give 6. Comment numbering therefore restarts for each repair.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim ssql As New TQuery(Me._Transaccion.Conexion)
        ssql.Selected(New TMax(New TField("A", "Comentario_Id"), "Maximo"))
        ssql.From(New TFrom("Taller_Comentario", "A", True))
        ssql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ssql.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
        ssql.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))

        If ssql.Open Then
            ' When the repair has no comments, MAX yields DBNull, so numbering starts at 1.
            If IsDBNull(ssql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The addition is done on the object read from the data row, and the result is
                ' converted to Long on return.
                Return ssql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' The error is thrown rather than returned, so a query failure here aborts Insert
            ' through its Catch.
            Throw New Exception(ssql.MSG_Error)
        End If
    End Function
End Class
