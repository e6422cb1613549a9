' Maintains the Servicio_Externo_Tipo table of service types for each company, keyed by Emp_Id and
' Tipo_Id. A caller fills Col, then calls Insert, Modify, Remove or ListKey, and each of these
' reads its key and values from that shared record. ListKey also writes the found row back into
' the record through Record_Load. List and the two Lista overloads read sets of rows instead,
' either into the inherited data set or as lists of records. These public data methods catch their
' own errors, log them with Save_Msg, keep the text in _MsgError and signal failure by returning
' False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TTipo_Servicio_Externo
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by the methods: the write methods and ListKey take their key from it,
    ''' ListKey and Record_Load fill it, and List resets it.
    ''' </summary>
    Private _Cols As New TRegServicio_Externo_Tipo

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegServicio_Externo_Tipo
        Get
            Return Me._Cols
        End Get
        Set(value As TRegServicio_Externo_Tipo)
            Me._Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim oSQL As New TInsert(_Transaccion.Conexion)
            
            ' The id is computed and stored in _Cols before the insert runs, so Col.Tipo_Id holds
            ' the new key after success. Emp_Id must already be set because numbering is counted
            ' within it. If the maximum query fails, GetNext_Identity throws and the Catch below
            ' turns that into False.
            _Cols.Tipo_Id = GetNext_Identity()
            
            oSQL.Table = "Servicio_Externo_Tipo"
            oSQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oSQL.Into("Tipo_Id", New TValue(_Cols.Tipo_Id))
            oSQL.Into("Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            ' The update timestamp comes from the application machine's clock, not from the
            ' database.
            oSQL.Into("Tipo_Fec_Actualizacion", New TValue(Now))

            If oSQL.Execute Then
                Return True
            Else
                Save_Msg(Me, oSQL.MSG_Error, "Insert")
                _MsgError = oSQL.MSG_Error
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
            Dim oSQL As New TUpdate(_Transaccion.Conexion)
            
            oSQL.Table = "Servicio_Externo_Tipo"
            ' Only the name and the timestamp change. Emp_Id and Tipo_Id serve only as the filter,
            ' so this method cannot change a type's key.
            oSQL.SetValue("Tipo_Nombre", New TValue(_Cols.Tipo_Nombre))
            oSQL.SetValue("Tipo_Fec_Actualizacion", New TValue(Now))

            oSQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oSQL.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))

            If oSQL.Execute Then
                Return True
            Else
                Save_Msg(Me, oSQL.MSG_Error, "Modify")
                _MsgError = oSQL.MSG_Error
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
            ' Before deleting, this looks for any Servicio_Externo row of the same company whose
            ' Servicio_Tipo equals this Tipo_Id. Top 1 is enough because only whether such a row
            ' exists matters.
            Dim oSQL_0 As New TQuery(_Transaccion.Conexion)
            With oSQL_0
                .Top = 1
                .Selected(New TField("A", "Tipo_Nombre"))
                .From(New TFrom("Servicio_Externo_Tipo", "A", True))
                .From(New TFrom("Servicio_Externo", "B", True))                
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Tipo"))
                If .Open Then
                    ' Zero rows means no service uses the type, so the delete goes ahead. For
                    ' example, if some service of company 2 has Servicio_Tipo 4, removing type 4
                    ' of company 2 is refused with the message below, while an unused type 5 is
                    ' deleted.
                    If .RowCount = 0 Then
                        Dim oSQL As New TDelete(_Transaccion.Conexion)
                        With oSQL
                            .Table = "Servicio_Externo_Tipo"
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))

                            If .Execute Then
                                Return True
                            Else
                                Save_Msg(Me, oSQL.MSG_Error, "Remove")
                                _MsgError = oSQL.MSG_Error
                                Return False
                            End If
                        End With
                    Else
                        Save_Msg(Me, "No se puede eliminar el Tipo de Servicio Externo ya que se encuentra asociado a un Servicio Externo.", "Remove")
                        _MsgError = "No se puede eliminar el Tipo de Servicio Externo ya que se encuentra asociado a un Servicio Externo."
                        Return False
                    End If
                Else
                    ' A failed reference check blocks the delete just like a found reference does,
                    ' but here the query's own error is reported.
                    Save_Msg(Me, oSQL_0.MSG_Error, "Remove")
                    _MsgError = oSQL_0.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSQL As New TQuery(_Transaccion.Conexion)
            With oSQL
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "Tipo_Nombre"))
                .From(New TFrom("Servicio_Externo_Tipo", "A", True))
                ' Both key parts come from _Cols. Record_Load reads only the first returned row.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        ' Record_Load reads Tables(0).Rows(0), so this query result must end up as
                        ' the first table in _Data after Clear.
                        _Data.Tables.Add(oSQL.Data)
                        Record_Load()
                        Return True
                    Else
                        ' When nothing matches, _Cols is reset so values from an earlier lookup
                        ' don't linger. This case is not logged with Save_Msg, unlike a failed
                        ' query.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, oSQL.MSG_Error, "ListKey")
                    _MsgError = oSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim oSQL As New TQuery(_Transaccion.Conexion)
            With oSQL
                .Selected(New TField("A", "Tipo_Id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))
                .From(New TFrom("Servicio_Externo_Tipo", "A", True))
                ' The company filter always applies. TipoFiltro Id adds an exact match on Tipo_Id,
                ' Nombre adds a Parecido match on the name, and any other value lists every type
                ' of the company.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                If .Open Then
                    ' Success does not depend on finding rows: an empty result still returns True
                    ' with _Eof set. The rows stay in _Data under the aliases Id and Nombre, and
                    ' _Cols is reset because no single record is selected.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(oSQL.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, oSQL.MSG_Error, "List")
                    _MsgError = oSQL.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista(Param As ParamFilter) As List(Of TRegServicio_Externo_Tipo)
        Try
            Dim oSQL As New TQuery(_Transaccion.Conexion)
            Dim oRes As New List(Of TRegServicio_Externo_Tipo)
            With oSQL
                .Selected(New TField("A", "Tipo_Id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))
                .From(New TFrom("Servicio_Externo_Tipo", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                If .Open Then
                    ' Rows are mapped through the aliases Id and Nombre. Emp_Id is not selected,
                    ' so the returned records leave it unset. A query error is thrown into the
                    ' Catch below, which makes the method return Nothing.
                    Return (From A In .Data.Rows Select New TRegServicio_Externo_Tipo() With {.Tipo_Id = A("Id"), .Tipo_Nombre = A("Nombre")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other overload, this one takes the company from _Cols.Emp_Id, so Col.Emp_Id must
    ''' be set before calling.
    ''' </summary>
    Public Function Lista() As List(Of TRegServicio_Externo_Tipo)
        Dim oRes As New List(Of TRegServicio_Externo_Tipo)
        Try
            Dim oSQL As New TQuery(_Transaccion.Conexion)
            With oSQL
                ' The join gives one row per matching service, so Distinct collapses a type used
                ' by several services into a single entry.
                .Distinct = True
                .Selected(New TField("A", "Tipo_Id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))
                .From(New TFrom("Servicio_Externo_Tipo", "A", True))
                .From(New TFrom("Servicio_Externo", "B", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Tipo"))
                ' Only types with at least one service whose Servicio_Pago_App is 1 are listed,
                ' and they are sorted by name.
                .Where(New TField("B", "Servicio_Pago_App"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    ' No rows yields an empty list, whereas a failure sets oRes to Nothing, so
                    ' callers can tell the two cases apart.
                    If .RowCount > 0 Then
                        For Each oData As DataRow In .Data.Rows
                            Dim oEnt As New TRegServicio_Externo_Tipo
                            With oEnt
                                .Tipo_Id = oData("Id")
                                .Tipo_Nombre = oData("Nombre")
                            End With
                            oRes.Add(oEnt)
                        Next
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            oRes = Nothing
        End Try
        Return oRes
    End Function

    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that fields not read from a column here don't keep values from
        ' an earlier record.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            _Cols.Tipo_Nombre = .Item("Tipo_Nombre")
        End With
    End Sub

    ''' <summary>
    ''' Returns the highest Tipo_Id within the current Emp_Id plus one, so numbering is per company.
    ''' For example, a company whose highest type is 7 gets 8. MAX over no rows gives NULL, so a
    ''' company's first type gets 1. A failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oSQL As New TQuery(_Transaccion.Conexion)
        With oSQL
            .Selected(New TMax(New TField("A", "Tipo_Id"), "Maximo"))
            .From(New TFrom("Servicio_Externo_Tipo", "A", True))
            ' The unqualified Emp_Id filter uses _Cols.Emp_Id, the same value Insert writes, so
            ' the computed maximum belongs to the company being inserted into.
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If .Open Then
                If IsDBNull(oSQL.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return oSQL.Data.Rows(0)("Maximo") + 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
