' Maintains rows of the Exp_Repartidor table, keyed by Emp_id, CC_Id and Repartidor_Id, through
' the query builders TInsert, TUpdate, TDelete and TQuery on the inherited transaction connection.
' The single record in _Cols is the shared working state: Insert, Modify, Modificar_Instancia_Id,
' Remove and ListKey take their keys and values from it, and ListKey fills it back through
' Record_Load. The list methods either load a two-column result into the inherited _Data set and
' reset _Cols, or return a List of records without touching _Data. Each public method reports
' failure by returning False or Nothing with the reason in _MsgError, and most also pass it to
' Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TRepartidor
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The working record. Insert, Modify, Modificar_Instancia_Id and Remove read it, ListKey
    ''' overwrites it from the database, and List and ListRepartidor_Site call Initialize on it
    ''' after loading.
    ''' </summary>
    Private _Cols As TRegRepartidor

    ''' <summary>
    ''' The connection only goes to the base class; every query here is built on
    ''' _Transaccion.Conexion, which comes from the base rather than from pConexion directly.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegRepartidor
    End Sub

    ''' <summary>
    ''' None of the key-based methods take parameters, so callers set Emp_id, CC_Id and, where
    ''' needed, Repartidor_Id on this record before calling them.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegRepartidor
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegRepartidor)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Emp_id and CC_Id must be set before calling, because GetNext_Identity scopes its MAX by
    ''' them; any Repartidor_Id the caller set is overwritten.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Oquery As New TInsert(_Transaccion.Conexion)
            Oquery.Table = "Exp_Repartidor"

            ' The new key is written into _Cols before the insert runs, so after success the
            ' caller reads it from Col; it stays there even if Execute fails. For example,
            ' existing ids 1, 2 and 5 in that company and call center give 6. If GetNext_Identity
            ' throws, the Catch below turns its query error into _MsgError and False.
            Me._Cols.Repartidor_Id = GetNext_Identity()

            ' Only these eight columns are inserted; Repartidor_Ultima_Orden,
            ' Repartidor_Consecutivo and Repartidor_Instanceid are left to the table's defaults.
            Oquery.Into("Emp_id", New TValue(Me._Cols.Emp_id))
            Oquery.Into("CC_Id", New TValue(Me._Cols.CC_Id))
            Oquery.Into("Repartidor_Id", New TValue(Me._Cols.Repartidor_Id))
            Oquery.Into("Repartidor_Nombre", New TValue(Me._Cols.Nombre))
            Oquery.Into("Repartidor_Estatus", New TValue(Me._Cols.Estatus))
            Oquery.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
            ' The timestamp is Now, the local clock of this process; Modify and
            ' Modificar_Instancia_Id stamp it the same way.
            Oquery.Into("Repartidor_Fec_Actualizacion", New TValue(Now))
            Oquery.Into("Usuario_Id", New TValue(Me._Cols.Usuario_Id))

            If Oquery.Execute Then Return (True) Else Save_Msg(Me, Oquery.MSG_Error, "Insert") : _MsgError = Oquery.MSG_Error : Return (False)

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Insert") : _MsgError = ex.Message : Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Updates the descriptive columns of the row matching the three key fields; the key columns
    ''' and Repartidor_Instanceid are never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Oquery As New TUpdate(_Transaccion.Conexion)
            Oquery.Table = "Exp_Repartidor"

            Oquery.SetValue("Repartidor_Nombre", New TValue(Me._Cols.Nombre))
            Oquery.SetValue("Repartidor_Estatus", New TValue(Me._Cols.Estatus))
            Oquery.SetValue("Suc_id", New TValue(Me._Cols.Suc_Id))
            Oquery.SetValue("Repartidor_Fec_Actualizacion", New TValue(Now))
            Oquery.SetValue("Usuario_Id", New TValue(Me._Cols.Usuario_Id))


            ' All three key filters are needed: GetNext_Identity numbers Repartidor_Id separately
            ' for each Emp_id and CC_Id, so the same id repeats across companies and call centers.
            Oquery.Where("Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Oquery.Where("CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
            Oquery.Where("Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))


            If Oquery.Execute Then Return (True) Else Save_Msg(Me, Oquery.MSG_Error, "Update") : _MsgError = Oquery.MSG_Error : Return (False)

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Update") : _MsgError = ex.Message : Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Updates only Repartidor_Instanceid plus the timestamp on the same three-key row, so it works
    ''' without the other fields having been loaded into _Cols.
    ''' </summary>
    Public Function Modificar_Instancia_Id() As Boolean
        Try
            Dim Oquery As New TUpdate(_Transaccion.Conexion)
            Oquery.Table = "Exp_Repartidor"


            Oquery.SetValue("Repartidor_Instanceid", New TValue(Me._Cols.Repartidor_Instanceid))
            Oquery.SetValue("Repartidor_Fec_Actualizacion", New TValue(Now))


            Oquery.Where("Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Oquery.Where("CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
            Oquery.Where("Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))


            If Oquery.Execute Then Return (True) Else Save_Msg(Me, Oquery.MSG_Error, "Update") : _MsgError = Oquery.MSG_Error : Return (False)

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Update") : _MsgError = ex.Message : Return (False)
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Oquery As New TDelete(_Transaccion.Conexion)

            ' Deletion only goes ahead when Repartidor_En_Orden returns False. That function also
            ' returns False when its own query fails, so _MsgError is checked to stop on query errors.
            _MsgError = ""
            Dim EnOrden As Boolean = Repartidor_En_Orden()
            If Not String.IsNullOrEmpty(_MsgError) Then Return (False)
            ' A record referenced by any row in either order table is kept, and this refusal path
            ' sets _MsgError without calling Save_Msg.
            If EnOrden = False Then

                Oquery.Table = "Exp_Repartidor"

                Oquery.Where("Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
                Oquery.Where("CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
                Oquery.Where("Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))

                If Oquery.Execute Then Return (True) Else Save_Msg(Me, Oquery.MSG_Error, "Remove") : _MsgError = Oquery.MSG_Error : Return (False)
            Else

                _MsgError = "El repartidor " & _Cols.Repartidor_Id & ", está asociado a órdenes; por lo tanto, no puede eliminarse."
                Return (False)

            End If



        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Remove") : _MsgError = ex.Message : Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Loads the one row for the three key fields into _Data and copies it into _Cols. This column
    ''' list must cover every name Record_Load looks up, since it reads each column by name.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim OQuery As TQuery
            OQuery = New TQuery(_Transaccion.Conexion)

            OQuery.Selected("A", "Emp_id")
            OQuery.Selected("A", "CC_Id")
            OQuery.Selected("A", "Repartidor_Id")
            OQuery.Selected("A", "Repartidor_Nombre")
            OQuery.Selected("A", "Repartidor_Estatus")
            OQuery.Selected("A", "Repartidor_Ultima_Orden")
            OQuery.Selected("A", "Repartidor_Consecutivo")
            OQuery.Selected("A", "Suc_Id")
            OQuery.Selected("A", "Repartidor_Fec_Actualizacion")
            OQuery.Selected("A", "Repartidor_Instanceid")

            OQuery.From("Exp_Repartidor", "A")

            OQuery.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            OQuery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
            OQuery.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))

            If OQuery.Open Then

                ' Record_Load reads Rows(0) without checking, so it is reached only when at least
                ' one row came back; with no rows _Cols is reset instead, so values from an
                ' earlier load do not remain.
                If OQuery.RowCount > 0 Then

                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new table has to be the first one
                    ' there; Clear is called before it is added.
                    Me.Clear()

                    _Data.Tables.Add(OQuery.Data)

                    Me.Record_Load()

                    Return (True)
                Else
                    _Eof = True : _MsgError = "No hay datos" : _Cols.Initialize() : Return (False)
                End If

            Else
                Save_Msg(Me, OQuery.MSG_Error, "ListKey") : _MsgError = OQuery.MSG_Error : Return (False)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "ListKey") : _MsgError = ex.Message : Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Filters by Param.Empresa and Param.CallCenter_Id, then narrows by at most one of Id, Nombre
    ''' or Sucursal as Param.TipoFiltro selects; any other TipoFiltro returns every row of that
    ''' company and call center.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try
            Dim OQuery As TQuery
            OQuery = New TQuery(_Transaccion.Conexion)

            OQuery.Selected("A", "Repartidor_Id", "Id")
            OQuery.Selected("A", "Repartidor_Nombre", "Nombre")

            OQuery.From("Exp_Repartidor", "A")

            OQuery.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Param.Empresa))
            OQuery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                OQuery.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                OQuery.Where("A", "Repartidor_Nombre", OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Sucursal Then
                OQuery.Where("A", "Suc_Id", OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If


            If OQuery.Open Then
                ' An empty result still returns True, so callers tell "none found" from failure by
                ' _Eof, not by the return value. _Cols is reset rather than loaded, because the
                ' aliased Id and Nombre columns do not match the names Record_Load reads.
                _Eof = (OQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(OQuery.Data)
                _MsgError = "" : _Cols.Initialize() : Return (True)
            Else
                Save_Msg(Me, OQuery.MSG_Error, "List") : _MsgError = OQuery.MSG_Error : Return (False)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "List") : _MsgError = ex.Message : Return (False)
        End Try

    End Function

    ''' <summary>
    ''' True when the record given by Param.Id has a row in Exp_Orden_Encabezado_Par whose
    ''' Estatus_id is in the listed set. Unlike Repartidor_En_Orden, it takes its keys from Param,
    ''' not _Cols, and checks only that one table. A failed query also returns False, with _MsgError
    ''' set. Nothing here clears _MsgError first, so telling the two cases apart needs it cleared
    ''' before the call, as Remove does for Repartidor_En_Orden.
    ''' </summary>
    Public Function Repartidor_Asignado_Orden(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim OQuery As TQuery
            OQuery = New TQuery(_Transaccion.Conexion)

            OQuery.Selected("A", "Repartidor_Id", "Id")

            OQuery.From("Exp_Orden_Encabezado_Par", "A")

            OQuery.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Param.Empresa))
            OQuery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            OQuery.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Param.Id))
            ' The set is passed to TConjunto as one ready-quoted string, so changing the statuses
            ' means editing this literal with the same quoting.
            OQuery.Where("A", "Estatus_id", OperadoresFiltros.En, New TConjunto("'R','P','F'"))

            If OQuery.Open Then
                If OQuery.RowCount > 0 Then
                    Return (True)
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, OQuery.MSG_Error, "Repartidor_Orden") : _MsgError = OQuery.MSG_Error : Return (False)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Repartidor_Orden") : _MsgError = ex.Message : Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Checks Exp_Orden_Encabezado_Par first and queries Exp_Orden_Encabezado only when that finds
    ''' nothing; the same TQuery is cleared and rebuilt for the second table. A row with any status
    ''' counts.
    ''' </summary>
    Public Function Repartidor_En_Orden() As Boolean
        Try
            Dim Orepa As New TQuery(_Transaccion.Conexion)

            Orepa.Selected("A", "Repartidor_Id", "Id")

            Orepa.From("Exp_Orden_Encabezado_Par", "A")

            Orepa.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Orepa.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
            Orepa.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))

            If Orepa.Open Then

                If Orepa.RowCount > 0 Then
                    Return (True)
                Else
                    Orepa.Clear()

                    Orepa.Selected("A", "Repartidor_Id", "Id")

                    Orepa.From("Exp_Orden_Encabezado", "A")

                    Orepa.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
                    Orepa.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))
                    Orepa.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Repartidor_Id))

                    If Orepa.Open Then

                        ' When the second query returns no rows, no Return runs, so the function
                        ' ends and yields False, the Boolean default in Visual Basic.
                        If Orepa.RowCount > 0 Then
                            Return (True)
                        End If

                    Else
                        Save_Msg(Me, Orepa.MSG_Error, "Repartidor_En_Orden") : _MsgError = Orepa.MSG_Error : Return (False)
                    End If
                End If

            Else
                Save_Msg(Me, Orepa.MSG_Error, "Repartidor_En_Orden") : _MsgError = Orepa.MSG_Error : Return (False)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Repartidor_Orden") : _MsgError = ex.Message : Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Lists Id and Nombre for the given company and call center, skipping rows whose
    ''' Repartidor_Estatus is "I". The keys come from the parameters, and neither _Data nor _Cols is
    ''' touched. A failure returns Nothing with _MsgError set and no Save_Msg call, while no rows
    ''' gives an empty list, so callers must check for Nothing separately from Count = 0.
    ''' </summary>
    Public Function Lista(ByVal pEmpresaId As Integer, ByVal pCC_Id As Integer) As List(Of TRegRepartidor)
        Dim pLista As New List(Of TRegRepartidor)

        Try

            Dim Osubclas As New TQuery(_Transaccion.Conexion)

            Osubclas.Selected("A", "Repartidor_Id", "Id")
            Osubclas.Selected("A", "Repartidor_Nombre", "Nombre")

            Osubclas.From("Exp_Repartidor", "A")

            Osubclas.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Osubclas.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(pCC_Id))
            Osubclas.Where("A", "Repartidor_Estatus", OperadoresFiltros.Diferente, New TValue("I"))

            If Osubclas.Open Then

                If Osubclas.RowCount > 0 Then

                    For Each regs As DataRow In Osubclas.Data.Rows
                        ' Each record gets only Repartidor_Id and Nombre; its other fields keep
                        ' the values a new TRegRepartidor starts with.
                        pLista.Add(New TRegRepartidor With {
                           .Repartidor_Id = regs("Id"),
                           .Nombre = regs("Nombre")
                           }
                    )
                    Next
                End If
            Else
                _MsgError = Osubclas.MSG_Error

                Return Nothing
            End If

        Catch e As Exception
            _MsgError = e.Message
            Return Nothing
        End Try

        Return pLista
    End Function
    ''' <summary>
    ''' Works the same way as List, but also excludes rows whose Repartidor_Estatus is "I". Like
    ''' List, it returns True on an empty result and signals that case through _Eof.
    ''' </summary>
    Public Function ListRepartidor_Site(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try
            Dim OQuery As TQuery
            OQuery = New TQuery(_Transaccion.Conexion)

            OQuery.Selected("A", "Repartidor_Id", "Id")
            OQuery.Selected("A", "Repartidor_Nombre", "Nombre")

            OQuery.From("Exp_Repartidor", "A")

            OQuery.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Param.Empresa))
            OQuery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            OQuery.Where("A", "Repartidor_Estatus", OperadoresFiltros.Diferente, New TValue("I"))


            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                OQuery.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                OQuery.Where("A", "Repartidor_Nombre", OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Sucursal Then
                OQuery.Where("A", "Suc_Id", OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If


            If OQuery.Open Then
                _Eof = (OQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(OQuery.Data)
                _MsgError = "" : _Cols.Initialize() : Return (True)
            Else
                Save_Msg(Me, OQuery.MSG_Error, "ListRepartidor_Site") : _MsgError = OQuery.MSG_Error : Return (False)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "ListRepartidor_Site") : _MsgError = ex.Message : Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Returns records carrying CC_Id, Nombre and Repartidor_Id. TipoFiltro narrows only by Id or
    ''' Nombre, so a Sucursal filter here returns the whole company and call center. As in Lista, a
    ''' failure gives Nothing and no rows gives an empty list, with _MsgError set and no Save_Msg
    ''' call.
    ''' </summary>
    Public Function Exp_Repartidor_ListWeb(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegRepartidor)
        Dim Lista As New List(Of TRegRepartidor)


        Try


            Dim OQuery As TQuery
            OQuery = New TQuery(_Transaccion.Conexion)

            OQuery.Selected("A", "Repartidor_Id", "Id")
            OQuery.Selected("A", "Repartidor_Nombre", "Nombre")
            OQuery.Selected("A", "CC_Id")


            OQuery.From("Exp_Repartidor", "A")

            OQuery.Where("A", "Emp_id", OperadoresFiltros.Igual, New TValue(Param.Empresa))
            OQuery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                OQuery.Where("A", "Repartidor_Id", OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                OQuery.Where("A", "Repartidor_Nombre", OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If


            If OQuery.Open Then

                If OQuery.RowCount > 0 Then


                    For Each regs As DataRow In OQuery.Data.Rows
                        Lista.Add(New TRegRepartidor() With
                            {
                         .CC_Id = regs("CC_Id"),
                             .Nombre = regs("Nombre"),
                             .Repartidor_Id = regs("Id")
                         })
                    Next

                End If


            Else
                Me._MsgError = OQuery.MSG_Error : Return (Nothing)
            End If

        Catch ex As Exception : Me._MsgError = ex.Message : Return (Nothing)
        End Try

        Return Lista
    End Function
    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols, so that table needs the ListKey column
    ''' names and at least one row; ListKey checks the row count before calling. Usuario_Id is not
    ''' among the columns read, so it keeps whatever Initialize gives it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)

            _Cols.Emp_id = .Item("Emp_id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Repartidor_Id = .Item("Repartidor_Id")
            _Cols.Nombre = .Item("Repartidor_Nombre")
            _Cols.Estatus = .Item("Repartidor_Estatus")
            _Cols.Ultima_Orden = .Item("Repartidor_Ultima_Orden")
            _Cols.Consecutivo = .Item("Repartidor_Consecutivo")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Fec_Actualizacion = .Item("Repartidor_Fec_Actualizacion")
            _Cols.Repartidor_Instanceid = .Item("Repartidor_Instanceid")


        End With
    End Sub

    ''' <summary>
    ''' Next key is the highest Repartidor_Id within this company and call center, plus one. For
    ''' example, a highest of 7 gives 8. With no rows, MAX is DBNull and the result is 1. A failed
    ''' query throws an exception carrying the query error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Oquery As New TQuery(_Transaccion.Conexion)
        Oquery.Selected(New TMax(New TField("A", "Repartidor_Id"), "Maximo"))
        Oquery.From("Exp_Repartidor", "A")
        Oquery.Where("A", "Emp_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
        Oquery.Where("A", "CC_Id", OperadoresFiltros.Igual, New TValue(Me._Cols.CC_Id))

        If Oquery.Open Then
            ' An aggregate MAX with no GROUP BY always returns exactly one row, so Rows(0) exists
            ' even when nothing matches the filters.
            If IsDBNull(Oquery.Data.Rows(0).Item("Maximo")) Then Return (1) Else Return (Oquery.Data.Rows(0).Item("Maximo") + 1)
        Else : Throw New Exception(Oquery.MSG_Error)
        End If
    End Function

End Class
