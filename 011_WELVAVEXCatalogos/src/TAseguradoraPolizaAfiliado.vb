' Reads and writes rows of the Aseguradora_Poliza_Afiliado table through one
' TRegAseguradoraPolizaAfiliado record kept in _Cols, building insert, update, delete and select
' commands on the inherited transaction's connection. The single-row lookups put their result into
' the inherited _Data and call Record_Load to copy the first row into _Cols. Callers must
' therefore fill the key fields in Col before calling them and read Col afterwards. List fills
' _Data but resets _Cols, while Lista and Lista_NumeroCertificado return typed lists and leave
' _Data alone. Errors are logged through MENSAJES.Save_Msg and kept in _MsgError, and the method
' returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TAseguradoraPolizaAfiliado
    Inherits TManagerTable
    'Definicion de los campos
    Private _Cols As New TRegAseguradoraPolizaAfiliado
    'Constructor
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Retorna o establece el valor de los campos.
    ''' </summary>
    Public Property Col() As TRegAseguradoraPolizaAfiliado
        Get
            Return _Cols
        End Get
        Set(value As TRegAseguradoraPolizaAfiliado)
            ' Replaces the whole record object, so a reference taken earlier from Col no longer
            ' follows later lookups.
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts the current record without an id column, then reads the generated key back into
    ''' _Cols.Id so that later Modify or Remove calls on this instance target the new row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim InsertCmd As New TInsert(_Transaccion.Conexion)
            InsertCmd.Table = "Aseguradora_Poliza_Afiliado"
            InsertCmd.Into("Aseguradora_Poliza_Id", New TValue(_Cols.Aseguradora_Poliza_Id))
            InsertCmd.Into("Afiliado_Nombre", New TValue(_Cols.Nombre))
            InsertCmd.Into("Afiliado_Numero_Certificado", New TValue(_Cols.Numero_Certificado))
            InsertCmd.Into("Afiliado_Identificacion", New TValue(_Cols.Identificacion))
            InsertCmd.Into("Parentesco_Id", New TValue(_Cols.Parentesco))
            InsertCmd.Into("Usuario_Id", New TValue(_Cols.UsuarioId))
            InsertCmd.Into("Afiliado_Activo", New TValue(Col.Activo))
            ' The update timestamp is the local clock at the moment of insertion, not a value
            ' taken from the record.
            InsertCmd.Into("AfiliadoPol_Fec_Actualizacion", New TValue(Now))

            If InsertCmd.Execute Then
                Dim vmdl As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' @@IDENTITY is the last identity value generated on this connection, so this
                ' query must run on the same connection right after the insert.
                vmdl.Selected(New TField("@@IDENTITY"))
                ' If this read fails, Insert still returns True and _Cols.Id keeps whatever value
                ' it had before.
                If vmdl.Open Then
                    _Cols.Id = CType(vmdl.Data.Rows(0).Item(0), Integer)
                End If
                Return True
            Else
                MENSAJES.Save_Msg(Me, InsertCmd.MSG_Error, "Insert")
                _MsgError = InsertCmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose key is _Cols.Id, including its policy id, so
    ''' the record can be moved to another policy. Usuario_Id is not in the update, so the user
    ''' stored at insertion stays.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Aseguradora_Poliza_Afiliado"
            Cmd.SetValue("Aseguradora_Poliza_Id", New TValue(_Cols.Aseguradora_Poliza_Id))
            Cmd.SetValue("Afiliado_Nombre", New TValue(_Cols.Nombre))
            Cmd.SetValue("Afiliado_Numero_Certificado", New TValue(_Cols.Numero_Certificado))
            Cmd.SetValue("Parentesco_Id", New TValue(_Cols.Parentesco))
            Cmd.SetValue("Afiliado_Activo", New TValue(_Cols.Activo))
            Cmd.SetValue("Afiliado_Identificacion", New TValue(_Cols.Identificacion))
            Cmd.SetValue("AfiliadoPol_Fec_Actualizacion", New TValue(Now))

            ' Only the row whose primary key equals _Cols.Id is touched; the values above all come
            ' from _Cols.
            Cmd.Where(New TField("Aseguradora_Poliza_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Cmd.Execute Then
                Return True
            Else

                MENSAJES.Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by row key together with the policy id, so a record whose Aseguradora_Poliza_Id no
    ''' longer matches the stored row does not remove it.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim vcmd As New TDelete(_Transaccion.Conexion)
            vcmd.Table = "Aseguradora_Poliza_Afiliado"
            vcmd.Where(New TField("Aseguradora_Poliza_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            vcmd.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Poliza_Id))

            If vcmd.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, vcmd.MSG_Error, "Remove")
                _MsgError = vcmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads a single row by _Cols.Id into _Data and _Cols. On no match it sets _Eof, resets _Cols
    ''' and returns False, which is the same result an error gives; _MsgError tells them apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Table.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))
            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("Aseguradora_Poliza_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added so that Tables(0), which Record_Load
                    ' reads, is this query's result.
                    Clear()
                    _Data.Tables.Add(Table.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Table.MSG_Error, "ListKey")
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with rows sorted by name. TipoFiltro Nombre matches the name with the Parecido
    ''' operator, Id matches the row key, and any other value returns every row of the table.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Table.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))
            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            If Param.TipoFiltro = TParam.Nombre Then
                Table.Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Table.Where(New TField("A", "Aseguradora_Poliza_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Table.OrdenBy(New TField("A", "Afiliado_Nombre"))
            If Table.Open Then
                ' An empty result still returns True; only _Eof tells the caller that nothing was
                ' found.
                _Eof = (Table.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Table.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, so after List the Col property does not
                ' describe any of the listed rows.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, Table.MSG_Error, "List")
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the members of the policy given in Param.Consecutivo as new record objects. Unlike
    ''' List, TipoFiltro Id here searches the identification document, not the row key.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAseguradoraPolizaAfiliado)
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Dim vLista As New List(Of TRegAseguradoraPolizaAfiliado)
            ' The aliases Id and AseguradoraPoliza_Id must match the names read in the projection
            ' below, or the mapping fails and the catch returns Nothing.
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id", "Id"))

            Table.Selected(New TField("A", "Aseguradora_Poliza_Id", "AseguradoraPoliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))

            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("A", "Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(Param.Consecutivo))
            If Param.TipoFiltro = TParam.Nombre Then
                Table.Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Table.Where(New TField("A", "Afiliado_Identificacion"), OperadoresFiltros.Parecido, New TConjunto(Param.Identificacion))
            ElseIf Param.TipoFiltro = TParam.NumeroCertificado Then
                ' The field is the concatenation of name and certificate number, so the search
                ' text in Param.Nombre can match either part; a row with name ANA and certificate
                ' 123 is searched as ANA123.
                Table.Where(New TField("A.Afiliado_Nombre + Afiliado_Numero_Certificado"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Table.OrdenBy(New TField("A", "Afiliado_Nombre"))
            If Table.Open Then
                ' Each row becomes a new record, and late binding converts the column objects to
                ' the record's property types.
                vLista = (From a As Object In Table.Data.Rows Select New TRegAseguradoraPolizaAfiliado With {
                         .Id = a("Id") _
                         , .Aseguradora_Poliza_Id = a("AseguradoraPoliza_Id") _
                         , .Nombre = a("Afiliado_Nombre") _
                         , .Identificacion = a("Afiliado_Identificacion") _
                         , .Numero_Certificado = a("Afiliado_Numero_Certificado") _
                         , .Parentesco = a("Parentesco_Id") _
                         , .Activo = a("Afiliado_Activo")
                         }).ToList()
            Else
                ' Throwing sends an open failure through the same catch as other errors, which
                ' logs it and returns Nothing.
                Throw New Exception(Table.MSG_Error)
            End If
            ' No matches give an empty list, not Nothing, so a caller can tell an empty policy
            ' from a failed query.
            Return vLista
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as Lista except for the certificate filter, which here is an exact match on the
    ''' certificate column.
    ''' </summary>
    Public Function Lista_NumeroCertificado(Param As ParamFilter) As List(Of TRegAseguradoraPolizaAfiliado)
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegAseguradoraPolizaAfiliado)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id", "Id"))

            Table.Selected(New TField("A", "Aseguradora_Poliza_Id", "AseguradoraPoliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))

            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("A", "Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(Param.Consecutivo))
            If Param.TipoFiltro = TParam.Nombre Then
                Table.Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Table.Where(New TField("A", "Afiliado_Identificacion"), OperadoresFiltros.Parecido, New TConjunto(Param.Identificacion))
            ElseIf Param.TipoFiltro = TParam.NumeroCertificado Then
                ' Param.Nombre carries the certificate number for this filter type.
                Table.Where(New TField("A.Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            Table.OrdenBy(New TField("A", "Afiliado_Nombre"))
            If Table.Open Then
                Lista = (From a As Object In Table.Data.Rows Select New TRegAseguradoraPolizaAfiliado With {
                         .Id = a("Id") _
                         , .Aseguradora_Poliza_Id = a("AseguradoraPoliza_Id") _
                         , .Nombre = a("Afiliado_Nombre") _
                         , .Identificacion = a("Afiliado_Identificacion") _
                         , .Numero_Certificado = a("Afiliado_Numero_Certificado") _
                         , .Parentesco = a("Parentesco_Id") _
                         , .Activo = a("Afiliado_Activo")
                         }).ToList()
            Else
                Throw New Exception(Table.MSG_Error)
            End If
            Return Lista
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the member of policy _Cols.Aseguradora_Poliza_Id with certificate
    ''' _Cols.Numero_Certificado and loads it into _Cols. A row whose relationship is a titular one
    ''' is preferred; otherwise the first row of the sorted result is used.
    ''' </summary>
    Public Function ListKey_Numero() As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Table.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))
            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Poliza_Id))
            Table.Where(New TField("Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TValue(_Cols.Numero_Certificado))

            ' Descending order on the active flag puts active rows first, so if no titular is
            ' found below, Record_Load takes an active row whenever there is one.
            Table.OrdenBy(New TField("A", "Afiliado_Activo"), TipoOrden.Descendente)
            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Dim aval As Boolean = False
                    For Each item As DataRow In Table.Data.Rows
                        ' Each row gets its own relationship lookup, so this costs one extra query
                        ' per row until a titular row is found.
                        Dim oAP As New TAfiliadoParentesco(_Transaccion.Conexion)
                        oAP.Col.Id = item("Parentesco_Id")
                        If oAP.ListKey Then
                            If oAP.Col.Titular Then
                                ' Clone copies only the columns and ImportRow copies this one row,
                                ' so _Data receives a one-row table with the same layout that
                                ' Record_Load expects.
                                Dim dt As DataTable = Table.Data.Clone
                                dt.ImportRow(item)
                                _Data.Tables.Add(dt)
                                aval = True
                                Exit For
                            End If
                        End If
                    Next
                    ' With no titular among the rows, the whole result is kept and Record_Load
                    ' reads its first row.
                    If Not aval Then
                        _Data.Tables.Add(Table.Data)
                    End If
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The throw reaches the catch, which logs the failure under the label
                ' ListKey_Numero.
                Throw New Exception(Table.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey_Numero")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row with certificate _Cols.Numero_Certificado and Parentesco_Id 1, the value this
    ''' class treats as titular. No policy filter and no ordering are applied, so if the same
    ''' certificate appears on several policies, whichever row comes first is loaded.
    ''' </summary>
    Public Function ListKey_Titular() As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Table.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))
            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TValue(_Cols.Numero_Certificado))
            Table.Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))

            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Table.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Logged under the label ListKey, the same label ListKey uses.
                MENSAJES.Save_Msg(Me, Table.MSG_Error, "ListKey")
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like ListKey_Titular but limited to policy pPoliza. Besides returning whether a titular
    ''' exists, it overwrites _Cols with the found row or resets it on a miss, so the caller's
    ''' current record is lost either way.
    ''' </summary>
    Public Function Existe_Titular(pPoliza As Integer, pNumeroCertificado As String) As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Aseguradora_Poliza_Afiliado_Id"))
            Table.Selected(New TField("A", "Aseguradora_Poliza_Id"))
            Table.Selected(New TField("A", "Afiliado_Nombre"))
            Table.Selected(New TField("A", "Afiliado_Identificacion"))
            Table.Selected(New TField("A", "Afiliado_Numero_Certificado"))
            Table.Selected(New TField("A", "Parentesco_Id"))
            Table.Selected(New TField("A", "Afiliado_Activo"))


            Table.From(New TFrom("Aseguradora_Poliza_Afiliado", "A", True))
            Table.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(pPoliza))
            Table.Where(New TField("Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TValue(pNumeroCertificado))
            Table.Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))
            If Table.Open Then
                If Table.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Table.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, Table.MSG_Error, "ListKey")
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks rows inactive and stamps the update time instead of deleting them. A titular
    ''' (Parentesco 1) deactivates every row of its policy that shares its certificate, for example
    ''' all rows of policy 5 with certificate C-7. Any other member deactivates only its own row.
    ''' </summary>
    Public Function Desactivar_Afiliados() As Boolean
        Try
            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Aseguradora_Poliza_Afiliado"
            Cmd.SetValue("Afiliado_Activo", New TValue(False))
            Cmd.SetValue("AfiliadoPol_Fec_Actualizacion", New TValue(Now))
            If _Cols.Parentesco = 1 Then
                'Desactivado de titular
                'Desactivar  todos los afiliados con el mismo numero de certificado y kdpoliza
                Cmd.Where(New TField("Afiliado_Numero_Certificado"), OperadoresFiltros.Igual, New TValue(_Cols.Numero_Certificado))
                Cmd.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Poliza_Id))
            Else
                'Desactivar solo el afiliado indicado de la poliza
                Cmd.Where(New TField("Aseguradora_Poliza_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                Cmd.Where(New TField("Aseguradora_Poliza_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Poliza_Id))
            End If

            If Cmd.Execute Then
                Return True
            Else
                ' Failures are logged under the label Modify.
                MENSAJES.Save_Msg(Me, Cmd.MSG_Error, "Modify")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
    ''' <summary>
    ''' Copies the first row of the first table in _Data into a freshly initialised _Cols. Null
    ''' name, identification and certificate become empty strings and a null relationship becomes 0,
    ''' while the id, policy id and active flag are assigned as read.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Every caller checks that the result has at least one row before calling this, because
        ' Rows(0) is read directly.
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Aseguradora_Poliza_Afiliado_Id")
            _Cols.Aseguradora_Poliza_Id = .Item("Aseguradora_Poliza_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Afiliado_Nombre")), .Item("Afiliado_Nombre"), "")
            _Cols.Identificacion = IIf(Not IsDBNull(.Item("Afiliado_Identificacion")), .Item("Afiliado_Identificacion"), "")
            _Cols.Numero_Certificado = IIf(Not IsDBNull(.Item("Afiliado_Numero_Certificado")), .Item("Afiliado_Numero_Certificado"), "")
            _Cols.Parentesco = IIf(Not IsDBNull(.Item("Parentesco_Id")), .Item("Parentesco_Id"), 0)
            _Cols.Activo = .Item("Afiliado_Activo")
        End With
    End Sub
End Class
