' Reads and writes the Marca_Comercial_x_Sucursal table, which links a commercial brand to a
' branch (Suc_Id) and marks one link per branch as principal. Callers fill the shared record in
' Col, then call Insert, Modify, Remove or ListKey, and each of these works from that record.
' ListKey copies the row it finds back into the record through Record_Load. Lista returns a
' filtered list and leaves the record alone. When the record is marked principal, Insert and
' Modify first clear the flag on every row of its branch, inside the same transaction, so the
' reset and the write commit or roll back together.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TMarcaComercialxSucursal : Inherits TManagerTable
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Holds the one current record; writes read from it, and ListKey and Record_Load overwrite it.
    ''' </summary>
    Dim _Cols As New TRegMarcaComercialxSucursal

    Property Col() As TRegMarcaComercialxSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegMarcaComercialxSucursal)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Inserts the current record as a new row and stores the generated key in _Cols.Id. For
    ''' example, if the database assigns identity 57, Col.Id is 57 after a True return.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The transaction opens before the principal reset, so a failed insert also restores
            ' the flags that were cleared on the branch.
            _Transaccion.BeginTransaction()
            'Actualiza Principal
            If _Cols.Principal Then
                If Not Modificar_Principal() Then
                    Throw New Exception(_MsgError)
                End If
            End If
            Dim _Tabla As New TInsert(_Transaccion.Conexion) With {.Table = "Marca_Comercial_x_Sucursal"}
            _Tabla.Into("Marca_Comercial_Id", New TValue(_Cols.Marca_Comercial_Id))
            _Tabla.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Tabla.Into("Marca_Principal", New TValue(_Cols.Principal))
            ' The timestamp comes from the server clock through Getdate(), not from the client.
            _Tabla.Into("Marca_Fec_Actualizacion", New TField("Getdate()"))
            If _Tabla.Execute Then
                Dim _Sql As New TQuery(_Transaccion.Conexion)
                ' On SQL Server, @@IDENTITY read on the same connection right after the insert
                ' returns the last identity value generated there.
                _Sql.Selected(New TField("@@IDENTITY"))
                If _Sql.Open Then
                    ' If this query does not open, Id stays as it was, but the insert still
                    ' commits.
                    _Cols.Id = _Sql.Data.Rows(0).Item(0)
                End If
            Else
                Throw New Exception(_Tabla.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            ' Any failure, including one raised from Modificar_Principal, undoes every step; the
            ' message is kept in _MsgError.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Updates only Marca_Principal and the timestamp on the row whose key is _Cols.Id; brand and
    ''' branch are not changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            'actualiza Principal
            If _Cols.Principal Then
                If Not Modificar_Principal() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            Dim iActualiza As New TUpdate(_Transaccion.Conexion) With {.Table = "Marca_Comercial_x_Sucursal"}

            iActualiza.SetValue("Marca_Principal", New TValue(_Cols.Principal))
            iActualiza.SetValue("Marca_Fec_Actualizacion", New TField("Getdate()"))

            iActualiza.Where(New TField("Marca_Comercial_x_Sucursal_Id"), , New TValue(_Cols.Id))
            If iActualiza.Execute Then

            Else
                Throw New Exception(iActualiza.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row with key _Cols.Id and then writes the table name and that key through
    ''' TBitTablaBorrar. This method neither begins nor commits a transaction.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim iBorrar As New TDelete(_Transaccion.Conexion) With {.Table = "Marca_Comercial_x_Sucursal"}

            iBorrar.Where(New TField("Marca_Comercial_x_Sucursal_Id"), , New TValue(_Cols.Id))

            If iBorrar.Execute Then

                ' The deletion entry is written only after the delete succeeds; if it fails,
                ' Remove returns False.
                Dim bitBorrar As New TBitTablaBorrar(_Transaccion.Conexion)
                bitBorrar.Col.Tabla_Nombre = "Marca_Comercial_x_Sucursal"
                bitBorrar.Col.Consecutivo = _Cols.Id
                If Not bitBorrar.Insert Then
                    Throw New Exception(bitBorrar.MSG_Error)
                End If

            Else
                Throw New Exception(iBorrar.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads the single row keyed by _Cols.Id. With zero rows it sets _Eof, resets _Cols, sets "No
    ''' hay datos" and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _Sql.Selected(New TField("A", "Marca_Comercial_x_Sucursal_Id"))
            _Sql.Selected(New TField("A", "Marca_Comercial_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Marca_Principal"))
            _Sql.Selected(New TField("A", "Marca_Fec_Actualizacion"))
            _Sql.From(New TFrom("Marca_Comercial_x_Sucursal", "A", True))
            _Sql.Where(New TField("Marca_Comercial_x_Sucursal_Id"), , New TValue(_Cols.Id))
            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes this result _Data.Tables(0), which is the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets Marca_Principal to False on every row of _Cols.Suc_Id, including the row being saved,
    ''' and the caller then writes True to that row. Example: branch 3 holds brands A (principal)
    ''' and B; saving B as principal clears both, then marks B. This runs on the caller's
    ''' transaction, so it must only be called after BeginTransaction.
    ''' </summary>
    Private Function Modificar_Principal() As Boolean
        Try
            Dim iActualiza As New TUpdate(_Transaccion.Conexion) With {.Table = "Marca_Comercial_x_Sucursal"}
            iActualiza.SetValue("Marca_Principal", New TValue(False))
            iActualiza.SetValue("Marca_Fec_Actualizacion", New TField("Getdate()"))
            iActualiza.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
            If Not iActualiza.Execute Then
                Throw New Exception(iActualiza.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Always filters by Param.Sucursal and adds a brand filter only when TipoFiltro is TParam.Id.
    ''' It returns an empty list when nothing matches and Nothing on error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMarcaComercialxSucursal)
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            Dim ListaMarca As New List(Of TRegMarcaComercialxSucursal)
            ' The aliases Id and Principal are the column names the projection below reads.
            _Sql.Selected(New TField("A", "Marca_Comercial_x_Sucursal_Id", "Id"))
            _Sql.Selected(New TField("A", "Marca_Comercial_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Marca_Principal", "Principal"))

            _Sql.From(New TFrom("Marca_Comercial_x_Sucursal", "A", True))
            _Sql.Where(New TField("Suc_Id"), , New TValue(Param.Sucursal))
            If Param.TipoFiltro = TParam.Id Then
                _Sql.Where(New TField("A", "Marca_Comercial_Id"), , New TValue(Param.Id))
            End If
            If _Sql.Open Then
                ListaMarca = (From A In _Sql.Data.Rows Select New TRegMarcaComercialxSucursal With {.Id = A("Id"),
                                                                                           .Marca_Comercial_Id = A("Marca_Comercial_Id"),
                                                                                           .Suc_Id = A("Suc_Id"),
                                                                                           .Principal = A("Principal")}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return ListaMarca
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Always returns 0; keys come from the database identity, which Insert reads back.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Reads the first row of the first table; ListKey calls it only after confirming at least one
    ''' row. Marca_Fec_Actualizacion is selected but not copied into the record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Marca_Comercial_x_Sucursal_Id")
            _Cols.Marca_Comercial_Id = .Item("Marca_Comercial_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Principal = .Item("Marca_Principal")
        End With
    End Sub
End Class
