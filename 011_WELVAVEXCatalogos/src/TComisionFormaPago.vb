' Stores and reads, per company, the commission percentage of each payment method in the
' Comision_Forma_Pago table, keyed by Emp_Id and FP_Id. List loads a company's rows into the
' inherited data set as Id and Porcentaje columns. Insert later writes those rows back for the
' company held in Col: it inserts them all when the company has no rows, or otherwise updates each
' one and adds the missing ones. InsertaLista and Lista do the same save and read with plain lists
' instead of the data set. ListKey loads one row into Col, and Remove deletes by the two keys in
' Col. Failures are logged through MENSAJES, kept in _MsgError and answered with False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TComisionFormaPago : Inherits TManagerTable
    ''' <summary>
    ''' Current record. Its Emp_Id sets the company for every query and write below, and Remove and
    ''' ListKey also take FP_Id from it.
    ''' </summary>
    Private _Cols As New TRegComisionFormaPago
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegComisionFormaPago
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegComisionFormaPago)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Saves the rows currently in _Data.Tables(0), which must have the Id and Porcentaje columns
    ''' that List produces. The company comes from Col.Emp_Id at call time, since those rows carry
    ''' no Emp_Id.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The choice between insert and update is made for the whole loaded set by company
            ' alone, not for each payment method. If a company already has any row, every row goes
            ' down the update path, which inserts the methods the company does not have yet.
            If Not Existe_FP() Then
                Return Insertar_FP()
            Else
                Return Actualizar_FP()
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Deletes the rows matching both Emp_Id and FP_Id from Col, so other payment methods of the
    ''' same company stay in place.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            With New TDelete(_Transaccion.Conexion)
                .Table = "Comision_Forma_Pago"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("FP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.FP_Id))

                ' A failed Execute reports through .MSG_Error rather than by throwing, so both the
                ' Else branch and the catch record a message.
                If .Execute Then
                    Return True
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With


        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the row matching both keys in Col. On success, Record_Load copies it into Col,
    ''' replacing the caller's values with the stored ones, including the update date.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "FP_Id"))
                .Selected(New TField("A", "FP_Porcentaje"))
                .Selected(New TField("A", "FP_Fec_Actualizacion"))

                .From(New TFrom("Comision_Forma_Pago", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "FP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.FP_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Call Clear()
                        Call _Data.Tables.Add(.Data)

                        Call Record_Load()

                        Return True
                    Else
                        ' No match is not logged as an error. Only _Eof and the message are set
                        ' and Col is re-initialized, so callers should check the return value or
                        ' Eof before using Col.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True even when the company has no rows, leaving _Eof True and an empty table. The
    ''' aliases Id and Porcentaje are the column names Insertar_FP and Actualizar_FP read, so
    ''' renaming them here breaks saving.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "FP_Id", "Id"))
                .Selected(New TField("A", "FP_Porcentaje", "Porcentaje"))

                .From(New TFrom("Comision_Forma_Pago", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)

                    _MsgError = ""
                    ' Col is re-initialized here, yet the save paths take the company from
                    ' Col.Emp_Id, so set Emp_Id after List and before Insert.
                    _Cols.Initialize()

                    Return True
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With


        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the same company-wide choice as Insert, but over the given list. Each entry supplies
    ''' FP_Id and Porcentaje, while the company still comes from Col.Emp_Id. An empty list for a
    ''' company with no rows returns True and writes nothing.
    ''' </summary>
    Public Function InsertaLista(pFormasPago As List(Of TRegComisionFormaPago)) As Boolean
        Dim Resp As Boolean = True
        Try

            If Not Existe_FP() Then
                Resp = Insertar_FormasPago(pFormasPago)
            Else
                Resp = Actualizar_FormasPago(pFormasPago)
            End If


        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Resp = False
        End Try
        Return Resp
    End Function
    ''' <summary>
    ''' Reads without touching _Data or Col, and each returned record has only FP_Id and Porcentaje
    ''' filled. A company with no rows gives an empty list, while a query or conversion failure
    ''' gives Nothing, so callers must tell the two apart.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegComisionFormaPago)
        Dim Resp As New List(Of TRegComisionFormaPago)
        Try

            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "FP_Id", "Id"))
                .Selected(New TField("A", "FP_Porcentaje", "Porcentaje"))

                .From(New TFrom("Comision_Forma_Pago", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                If .Open Then

                    ' CInt and CDbl throw on a DBNull value, which lands in the catch and makes
                    ' the whole call return Nothing.
                    Resp = (From DR As Object In .Data.Rows
                            Select New TRegComisionFormaPago With {.FP_Id = CInt(DR("Id")), .Porcentaje = CDbl(DR("Porcentaje"))}).ToList

                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With


        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
        Return Resp
    End Function
    ''' <summary>
    ''' Reads only the first row of the first table and relies on ListKey having checked RowCount
    ''' &gt; 0 first. A DBNull in any of the four columns makes CInt, CDbl or CDate throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.FP_Id = CInt(.Item("FP_Id"))
            _Cols.Porcentaje = CDbl(.Item("FP_Porcentaje"))
            _Cols.Fec_Actualizacion = CDate(.Item("FP_Fec_Actualizacion"))
        End With
    End Sub

    ''' <summary>
    ''' Returns a fixed 1. The inserts in this class write Emp_Id and FP_Id from supplied values and
    ''' never call it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Checks whether the company in Col has any row at all, regardless of payment method. A failed
    ''' query is logged and also yields False, which sends Insert and InsertaLista down the plain
    ''' insert path.
    ''' </summary>
    Private Function Existe_FP() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "FP_Id", "Id"))

                .From(New TFrom("Comision_Forma_Pago", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                If .Open Then
                    Return .RowCount > 0
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Existe_FP")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Existe_FP")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every loaded row for the company in Col, and an empty table writes nothing and
    ''' returns True. It stops at the first failed row, and rows already executed in this call are
    ''' not undone here.
    ''' </summary>
    Private Function Insertar_FP() As Boolean
        Try
            With New TInsert(_Transaccion.Conexion)
                For Each Dr As DataRow In _Data.Tables(0).Rows
                    .Table = "Comision_Forma_Pago"

                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("FP_Id", New TValue(Dr("Id")))
                    .Into("FP_Porcentaje", New TValue(Dr("Porcentaje")))
                    .Into("FP_Fec_Actualizacion", New TValue(Now))

                    If .Execute Then
                        ' One builder serves all rows, so it is cleared after each success before
                        ' the next row's values are added. Now is read per row, so timestamps
                        ' within one call can differ slightly.
                        .Clear()
                    Else
                        Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insertar_FP")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                Next

                Return True

            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_FP")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Worked case: company 5 has methods 1 and 2 stored, and the loaded set holds 1, 2 and 3.
    ''' Methods 1 and 2 get new percentages and dates, and 3 is inserted. Stored methods absent from
    ''' the set are kept, never deleted.
    ''' </summary>
    Private Function Actualizar_FP() As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                For Each Dr As DataRow In _Data.Tables(0).Rows

                    ' A failed existence query throws from Existe_FP_Metodo and reaches this
                    ' method's catch, which logs it under Actualizar_FP and returns False.
                    If Not Existe_FP_Metodo(Dr("Id")) Then
                        ' The insert uses its own builder, so the update builder stays empty when
                        ' Continue For skips to the next row.
                        If Not Insertar_FP_Metodo(Dr("Id"), Dr("Porcentaje")) Then Return False
                        Continue For
                    End If

                    .Table = "Comision_Forma_Pago"

                    .SetValue("FP_Porcentaje", New TValue(Dr("Porcentaje")))
                    .SetValue("FP_Fec_Actualizacion", New TValue(Now))

                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    ' Filtering on both keys limits the update to this method of this company.
                    ' Without the FP_Id filter, every method of the company would get the same
                    ' percentage.
                    .Where(New TField("FP_Id"), OperadoresFiltros.Igual, New TValue(Dr("Id")))

                    If .Execute Then
                        .Clear()
                    Else
                        Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Actualizar_FP")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                Next

                Return True

            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Actualizar_FP")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' List counterpart of Insertar_FP, with the same columns and the same stop at the first failed
    ''' row, taking FP_Id and Porcentaje from each record.
    ''' </summary>
    Private Function Insertar_FormasPago(pFormasPago As List(Of TRegComisionFormaPago)) As Boolean
        Try
            With New TInsert(_Transaccion.Conexion)
                For Each Dr As TRegComisionFormaPago In pFormasPago
                    .Table = "Comision_Forma_Pago"

                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("FP_Id", New TValue(Dr.FP_Id))
                    .Into("FP_Porcentaje", New TValue(Dr.Porcentaje))
                    .Into("FP_Fec_Actualizacion", New TValue(Now))

                    If .Execute Then
                        .Clear()
                    Else
                        Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insertar_FormasPago")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                Next

                Return True

            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_FormasPago")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' List counterpart of Actualizar_FP, with the same per-method check, insert when missing, and
    ''' update on both keys.
    ''' </summary>
    Private Function Actualizar_FormasPago(pFormasPago As List(Of TRegComisionFormaPago)) As Boolean
        Try
            With New TUpdate(_Transaccion.Conexion)
                For Each Dr As TRegComisionFormaPago In pFormasPago

                    If Not Existe_FP_Metodo(Dr.FP_Id) Then
                        If Not Insertar_FP_Metodo(Dr.FP_Id, Dr.Porcentaje) Then Return False
                        Continue For
                    End If

                    .Table = "Comision_Forma_Pago"

                    .SetValue("FP_Porcentaje", New TValue(Dr.Porcentaje))
                    .SetValue("FP_Fec_Actualizacion", New TValue(Now))

                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("FP_Id"), OperadoresFiltros.Igual, New TValue(Dr.FP_Id))

                    If .Execute Then
                        .Clear()
                    Else
                        Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Actualizar_FormasPago")
                        _MsgError = .MSG_Error
                        Return False
                    End If
                Next

                Return True

            End With
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Actualizar_FormasPago")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes Object so it accepts both DataRow cells and typed FP_Id values. It has no Try, so a
    ''' failed query throws the builder's message for the caller's catch to handle.
    ''' </summary>
    Private Function Existe_FP_Metodo(pFP_Id As Object) As Boolean
        With New TQuery(_Transaccion.Conexion)
            .Selected(New TField("A", "FP_Id", "Id"))
            .From(New TFrom("Comision_Forma_Pago", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "FP_Id"), OperadoresFiltros.Igual, New TValue(pFP_Id))
            If .Open Then Return .RowCount > 0
            Throw New Exception(.MSG_Error)
        End With
    End Function

    ''' <summary>
    ''' Inserts one method for the company in Col, stamped with the current time. A failed Execute
    ''' is logged under this method's name and returns False, while exceptions pass to the caller.
    ''' </summary>
    Private Function Insertar_FP_Metodo(pFP_Id As Object, pPorcentaje As Object) As Boolean
        With New TInsert(_Transaccion.Conexion)
            .Table = "Comision_Forma_Pago"
            .Into("Emp_Id", New TValue(_Cols.Emp_Id))
            .Into("FP_Id", New TValue(pFP_Id))
            .Into("FP_Porcentaje", New TValue(pPorcentaje))
            .Into("FP_Fec_Actualizacion", New TValue(Now))
            If .Execute Then Return True
            Call MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insertar_FP_Metodo")
            _MsgError = .MSG_Error
            Return False
        End With
    End Function

End Class
