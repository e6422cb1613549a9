' Keeps the rows of table Eco_Gasto_Envio_X_Nivel in step with the record held in Col. Each row
' ties an Emp_id and Suc_id, a Nivel1/Nivel2/Nivel3 triple, a Gasto_Id, a CC_Id and a Zona_Id.
' Callers fill Col, then call Insert, Remove, ListKey or Lista; every statement runs on
' _Transaccion.Conexion. Failures are logged through Save_Msg and copied to _MsgError instead of
' reaching the caller as exceptions. Insert first clears the matching level subtree with
' RemoveByNivel, then writes one row or, for an incomplete triple, one row per Nivel3 record found
' through TEcoNivel3. ListKey reads one row back into Col via Record_Load, while Lista returns
' joined rows with level names and zone description.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TEcoGastoEnvioXNivel
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current record: Insert, Remove, ListKey and Lista read their keys and values from it, and
    ''' ListKey overwrites it through Record_Load or resets it when no row matches.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel


    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces rather than adds: RemoveByNivel first deletes every row of this Emp_id and Suc_id
    ''' under the given level prefix, whatever its Gasto_Id, so a level keeps only the values
    ''' written last. If that delete fails, False is returned with _MsgError already set by
    ''' RemoveByNivel.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If Me.RemoveByNivel(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Nivel1_Id, _Cols.Nivel2_Id, _Cols.Nivel3_Id) = True Then
                ' Only a complete triple is written as a single row; otherwise InsertByNivel
                ' expands the partial levels. Example: Nivel1_Id 4, Nivel2_Id 9, Nivel3_Id 0
                ' deletes the rows under 4/9, then inserts one row per Nivel3 record that
                ' ListaPorNivel returns for 4 and 9.
                If _Cols.Nivel1_Id > 0 AndAlso _Cols.Nivel2_Id > 0 AndAlso _Cols.Nivel3_Id > 0 Then
                    Dim Exec As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                    Exec.Table = "Eco_Gasto_Envio_X_Nivel"
                    Exec.Into("Emp_id", New TValue(_Cols.Emp_Id))
                    Exec.Into("Suc_id", New TValue(_Cols.Suc_Id))
                    Exec.Into("Nivel1_Id", New TValue(_Cols.Nivel1_Id))
                    Exec.Into("Nivel2_Id", New TValue(_Cols.Nivel2_Id))
                    Exec.Into("Nivel3_Id", New TValue(_Cols.Nivel3_Id))
                    Exec.Into("Gasto_Id", New TValue(_Cols.Gasto_Id))
                    Exec.Into("CC_Id", New TValue(_Cols.CallCenter_Id))
                    Exec.Into("Zona_Id", New TValue(_Cols.Zona_Id))
                    If Not Exec.Execute() Then
                        ' Throwing sends a failed insert into the Catch below, which logs it under
                        ' "Insert" and returns False.
                        Throw New Exception(Exec.MSG_Error)
                    End If
                Else
                    Return InsertByNivel()
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes no database change and returns True; changing a stored row goes through Insert, which
    ''' deletes and rewrites.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Deletes only a row whose eight columns all equal the values in Col, so if any one of them
    ''' differs from the stored row, nothing matches.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Exec As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Exec.Table = "Eco_Gasto_Envio_X_Nivel"
            Exec.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Exec.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Exec.Where(New TField("Nivel1_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))
            Exec.Where(New TField("Nivel2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            Exec.Where(New TField("Nivel3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_Id))
            Exec.Where(New TField("Gasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Gasto_Id))
            Exec.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CallCenter_Id))
            Exec.Where(New TField("Zona_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Zona_Id))

            If Exec.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Exec.MSG_Error, "Remove")
                _MsgError = Exec.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up by Emp_id, Suc_id and the three level ids only; Gasto_Id, CC_Id and Zona_Id in Col
    ''' are not used as filters and are overwritten from the first matching row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try


            ' Emp_id is selected so that Record_Load reads it back from the row.
            Dim oData As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            oData.Selected(New TField("A", "Emp_id", "Emp_Id"))
            oData.Selected(New TField("A", "Suc_id", "Suc_Id"))
            oData.Selected(New TField("A", "Nivel1_Id", "Nivel1_Id"))
            oData.Selected(New TField("A", "Nivel2_Id", "Nivel2_Id"))
            oData.Selected(New TField("A", "Nivel3_Id", "Nivel3_Id"))
            oData.Selected(New TField("A", "Gasto_Id", "Gasto_Id"))
            oData.Selected(New TField("A", "CC_Id", "CC_Id"))
            oData.Selected(New TField("A", "Zona_Id", "Zona_Id"))
            oData.From(New TFrom("Eco_Gasto_Envio_X_Nivel", "A", True))

            oData.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oData.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oData.Where(New TField("Nivel1_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_Id))
            oData.Where(New TField("Nivel2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_Id))
            oData.Where(New TField("Nivel3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel3_Id))

            If oData.Open Then
                If oData.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads the first row of _Data.Tables(0), so the query result is
                    ' added after Clear and before that call.
                    Call Clear()
                    _Data.Tables.Add(oData.Data)
                    Call Record_Load()
                    Return True
                Else
                    ' With no match, Col is reset through Initialize so values from an earlier
                    ' load are not left in it, and _Eof marks the empty result.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oData.MSG_Error, "ListKey")
                _MsgError = oData.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Applies no filter and returns True without reading anything.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows for Col's Emp_id, Suc_id and Gasto_Id with level names and zone
    ''' description. It returns Nothing, not an empty list, when no row matches or the query cannot
    ''' open, so callers must test for Nothing.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoGastoEnvioXNivel)
        Try
            Dim Resultado As New List(Of WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel)

            Dim Exec As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Exec.Selected(New TField("A", "Suc_id", "Suc_Id"))
            Exec.Selected(New TField("A", "Nivel1_Id", "Nivel1_Id"))
            Exec.Selected(New TField("A", "Nivel2_Id", "Nivel2_Id"))
            Exec.Selected(New TField("A", "Nivel3_Id", "Nivel3_Id"))
            Exec.Selected(New TField("A", "Gasto_Id", "Gasto_Id"))
            Exec.Selected(New TField("A", "CC_Id", "CC_Id"))
            Exec.Selected(New TField("A", "Zona_Id", "Zona_Id"))

            Exec.Selected(New TField("B", "Nivel1_Nombre", "Nivel1_Nombre"))
            Exec.Selected(New TField("C", "Nivel2_Nombre", "Nivel2_Nombre"))
            Exec.Selected(New TField("D", "Nivel3_Nombre", "Nivel3_Nombre"))
            Exec.Selected(New TField("Z", "Zona_Descripcion", "Zona_Descripcion"))
            Exec.From(New TFrom("Eco_Gasto_Envio_X_Nivel", "A", True))

            ' These tables are linked only by the Where equalities below, so a row whose zone or
            ' level records have no match does not appear in the result.
            Exec.From(New TFrom("Eco_Zona", "Z", True))
            Exec.From(New TFrom("Eco_Nivel1", "B", True))
            Exec.From(New TFrom("Eco_Nivel2", "C", True))
            Exec.From(New TFrom("Eco_Nivel3", "D", True))

            Exec.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Exec.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Exec.Where(New TField("A", "Gasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Gasto_Id))
            Exec.Where(New TField("Z", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Exec.Where(New TField("Z", "CC_id"), OperadoresFiltros.Igual, New TField("A", "CC_Id"))
            Exec.Where(New TField("Z", "Zona_id"), OperadoresFiltros.Igual, New TField("A", "Zona_id"))

            Exec.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Exec.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_Id"))
            ' Level 1 and level 2 records must have state "A"; Nivel3 has no state filter, so a
            ' row under an inactive Nivel1 or Nivel2 is dropped while its Nivel3 state does not
            ' matter.
            Exec.Where(New TField("B", "Nivel1_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            Exec.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Exec.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_Id"))
            Exec.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_Id"))
            Exec.Where(New TField("C", "Nivel2_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            Exec.Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Exec.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel1_Id"))
            Exec.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel2_Id"))
            Exec.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("A", "Nivel3_Id"))

            If Exec.Open Then
                If Exec.RowCount > 0 Then
                    For Each Row As DataRow In Exec.Data.Rows
                        ' Emp_id is not selected, so Emp_Id is not assigned on the returned items;
                        ' the zone's Zona_Descripcion is stored in Zona_Nombre.
                        Dim Rec As New WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXNivel
                        Rec.CallCenter_Id = Row("CC_Id")
                        Rec.Gasto_Id = Row("Gasto_Id")
                        Rec.Nivel1_Id = Row("Nivel1_Id")
                        Rec.Nivel1_Nombre = Row("Nivel1_Nombre")
                        Rec.Nivel2_Id = Row("Nivel2_Id")
                        Rec.Nivel2_Nombre = Row("Nivel2_Nombre")
                        Rec.Nivel3_Id = Row("Nivel3_Id")
                        Rec.Nivel3_Nombre = Row("Nivel3_Nombre")
                        Rec.Suc_Id = Row("Suc_Id")
                        Rec.Zona_Id = Row("Zona_Id")
                        Rec.Zona_Nombre = Row("Zona_Descripcion")

                        Resultado.Add(Rec)
                    Next
                    Return Resultado
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every level row of one Gasto_Id for the given Emp_id and Suc_id, whatever its Nivel,
    ''' CC_Id or Zona_Id. Errors are logged under the "Remove" label.
    ''' </summary>
    Public Function RemoveByGastoEnvio(pEmp_Id As Integer, pSuc_Id As Integer, pGasto_Id As Integer) As Boolean
        Try
            Dim Exec As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Exec.Table = "Eco_Gasto_Envio_X_Nivel"
            Exec.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Exec.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Exec.Where(New TField("Gasto_Id"), OperadoresFiltros.Igual, New TValue(pGasto_Id))

            If Exec.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Exec.MSG_Error, "Remove")
                _MsgError = Exec.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on a level only while every level above it is above zero. Example: 3, 0, 8 filters
    ''' on Nivel1_Id = 3 alone and ignores 8, and a Nivel1_Id of 0 removes all rows of that Emp_id
    ''' and Suc_id. No Gasto_Id filter is applied, which is why Insert clears other Gasto_Id values
    ''' too.
    ''' </summary>
    Public Function RemoveByNivel(pEmp_Id As Integer, pSuc_Id As Integer, pNivel1_Id As Integer, pNivel2_Id As Integer, pNivel3_Id As Integer) As Boolean
        Try
            Dim Exec As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Exec.Table = "Eco_Gasto_Envio_X_Nivel"
            Exec.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Exec.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            If pNivel1_Id > 0 Then
                Exec.Where(New TField("Nivel1_Id"), OperadoresFiltros.Igual, New TValue(pNivel1_Id))
                If pNivel2_Id > 0 Then
                    Exec.Where(New TField("Nivel2_Id"), OperadoresFiltros.Igual, New TValue(pNivel2_Id))
                    If pNivel3_Id > 0 Then
                        Exec.Where(New TField("Nivel3_Id"), OperadoresFiltros.Igual, New TValue(pNivel3_Id))
                    End If
                End If
            End If
            If Exec.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Exec.MSG_Error, "Remove")
                _MsgError = Exec.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col, so callers must have placed a non-empty
    ''' table there, as ListKey does, or the Rows(0) access fails. The column names read here are
    ''' the aliases selected in ListKey.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As System.Data.DataRow

        _Cols.Initialize()
        Row = Me._Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Suc_Id = Row("Suc_Id")
        _Cols.Nivel1_Id = Row("Nivel1_Id")
        _Cols.Nivel2_Id = Row("Nivel2_Id")
        _Cols.Nivel3_Id = Row("Nivel3_Id")
        _Cols.Gasto_Id = Row("Gasto_Id")
        _Cols.CallCenter_Id = Row("CC_Id")
        _Cols.Zona_Id = Row("Zona_Id")
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Constant 1; no method in this class calls it, since every row's key is made of the supplied
    ''' ids.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


    ''' <summary>
    ''' Expands a partial level choice into full triples. TEcoNivel3.ListaPorNivel, given Col's
    ''' Emp_id, Nivel1_Id and Nivel2_Id, supplies the Nivel3 records. Each becomes one row with that
    ''' record's three level ids plus Col's Emp_id, Suc_id, Gasto_Id, CC_Id and Zona_Id.
    ''' </summary>
    Protected Function InsertByNivel() As Boolean
        Try
            Dim oTable As New TEcoNivel3(_Transaccion.Conexion)
            Dim Row As TRegEcoNivel3
            Dim Lista As List(Of TRegEcoNivel3) = oTable.ListaPorNivel(_Cols.Emp_Id, _Cols.Nivel1_Id, _Cols.Nivel2_Id)
            ' Nothing from ListaPorNivel is treated as an error, reported with TEcoNivel3's
            ' message, while an empty list skips the loop and returns True with no rows written.
            If IsNothing(Lista) Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oTable.MSG_Error, "ListaPorNivel3")
                _MsgError = oTable.MSG_Error
                Return False
            End If

            If Lista.Count > 0 Then
                Dim Exec As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                For Each Row In Lista
                    ' One TInsert is reused, so Clear before each row keeps the previous row's
                    ' columns from piling up.
                    Exec.Clear()
                    Exec.Table = "Eco_Gasto_Envio_X_Nivel"
                    Exec.Into("Emp_id", New TValue(_Cols.Emp_Id))
                    Exec.Into("Suc_id", New TValue(_Cols.Suc_Id))
                    Exec.Into("Nivel1_Id", New TValue(Row.Nivel1_Id))
                    Exec.Into("Nivel2_Id", New TValue(Row.Nivel2_Id))
                    Exec.Into("Nivel3_Id", New TValue(Row.Nivel3_Id))
                    Exec.Into("Gasto_Id", New TValue(_Cols.Gasto_Id))
                    Exec.Into("CC_Id", New TValue(_Cols.CallCenter_Id))
                    Exec.Into("Zona_Id", New TValue(_Cols.Zona_Id))
                    ' The first failing insert stops the loop; rows inserted in earlier iterations
                    ' are not deleted here.
                    If Not Exec.Execute() Then
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Exec.MSG_Error, "Insert")
                        _MsgError = Exec.MSG_Error
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "InsertByNivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
