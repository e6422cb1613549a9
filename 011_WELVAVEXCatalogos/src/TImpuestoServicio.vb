' Keeps the PV_Servicio_Impuesto rows that link a service to a tax within a company, building SQL
' through the TQuery, TInsert, TUpdate and TDelete helpers on the connection held by the inherited
' _Transaccion. Insert, Modify and Remove each build one statement keyed on Emp_Id, Servicio_Id
' and Impuesto_Id taken from _Cols. Insert first asks ValidaTipoImpuesto whether the service
' already has a sales tax, and Remove first calls ListKey so that _Cols carries the Consecutivo
' written to the deletion log. List and Lista read the taxes attached to one service: List puts
' them in the inherited _Data, and Lista returns them as records. GuardarImpuestoXServicio and
' EliminarImpuestoXServicio confirm through TServicio that the service exists before they insert
' or remove.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TImpuestoServicio
    Inherits TManagerTable

    ''' <summary>
    ''' Every statement reads its key from this record, so set Emp_Id, Servicio_Id and Impuesto_Id
    ''' before calling Insert, Modify, Remove or ListKey; ListKey overwrites it with the stored row,
    ''' and List resets it.
    ''' </summary>
    Private _Cols As New TRegServicioImpuesto

    Public Property Col As TRegServicioImpuesto
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegServicioImpuesto)
            _Cols = Value
        End Set
    End Property

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    Public Overrides Function Insert() As Boolean
        Try
            Dim tIns As New TInsert(_Transaccion.Conexion)

            ' Insert proceeds only when ValidaTipoImpuesto returns False, that is no conflicting
            ' tax. A failed validation query is thrown into the Catch below.
            If ValidaTipoImpuesto() <> True Then
                tIns.Table = "PV_Servicio_Impuesto"

                tIns.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                tIns.Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
                tIns.Into("Impuesto_Id", New TValue(_Cols.Impuesto_Id))
                ' The update stamp is the local clock of the machine running this code, not a
                ' database server time.
                tIns.Into("SI_Fec_Actualizacion", New TValue(Now))

                If tIns.Execute Then
                    Return True
                Else
                    ' The failure is logged and its text copied into _MsgError, so the caller sees
                    ' False plus a message and no exception.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tIns.MSG_Error, "Insert")
                    _MsgError = tIns.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "Este servicio ya tiene relacionado un impuesto para venta"

                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim tUpd As New TUpdate(_Transaccion.Conexion)
            tUpd.Table = "PV_Servicio_Impuesto"

            ' The update changes only the timestamp, because all three key columns are filters and
            ' none is set. Success depends only on Execute, so a key that matches no row still
            ' returns True.
            tUpd.SetValue("SI_Fec_Actualizacion", New TValue(Now))

            tUpd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tUpd.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
            tUpd.Where(New TField("Impuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_Id))

            If tUpd.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tUpd.MSG_Error, "Modify")
                _MsgError = tUpd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' ListKey copies the stored Consecutivo into _Cols for the log entry below. Its result
            ' is ignored: when no row matches, _Cols keeps its earlier values, the delete affects
            ' zero rows and no log entry is written.
            ListKey()
            Dim tDel As New TDelete(_Transaccion.Conexion)

            tDel.Table = "PV_Servicio_Impuesto"

            tDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tDel.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
            tDel.Where(New TField("Impuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_Id))

            If tDel.Execute Then
                ' The deletion is logged only when a row was actually removed, recording the table
                ' name and the Consecutivo loaded by ListKey. If that log insert fails, it is
                ' thrown into the Catch, so Remove returns False even though the delete has
                ' already run on the same connection.
                If tDel.RowAfected > 0 Then
                    Dim Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                    Bit.Col.Tabla_Nombre = "PV_Servicio_Impuesto"
                    Bit.Col.Consecutivo = _Cols.Consecutivo
                    If Not Bit.Insert Then
                        Throw New System.Exception(Bit.MSG_Error)
                    End If
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tDel.MSG_Error, "Remove")
                _MsgError = tDel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim tsql As New TQuery(_Transaccion.Conexion)

            ' Consecutivo is selected along with the key so that Record_Load can put it into
            ' _Cols.
            tsql.Selected(New TField("A", "Consecutivo"))
            tsql.Selected(New TField("A", "Emp_Id"))
            tsql.Selected(New TField("A", "Servicio_Id"))
            tsql.Selected(New TField("A", "Impuesto_Id"))

            tsql.From(New TFrom("PV_Servicio_Impuesto", "A", True))

            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
            tsql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_Id))

            If tsql.Open Then
                ' An empty result sets _Eof and the message "No hay datos" and returns False,
                ' leaving _Cols untouched.
                If tsql.RowCount > 0 Then
                    _Eof = False

                    ' Clear comes before the new table is added, so the result is Tables(0), which
                    ' is the table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(tsql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tsql.MSG_Error, "ListKey")
                _MsgError = tsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim tsql As New TQuery(_Transaccion.Conexion)

            tsql.Selected(New TField("B", "Impuesto_Id"))
            tsql.Selected(New TField("B", "Impuesto_Nombre"))

            tsql.From(New TFrom("PV_Servicio_Impuesto", "A", True))
            tsql.From(New TFrom("Impuesto", "B", True))

            ' The first two filters join each link row to its Impuesto row by company and tax id.
            ' The last two limit the result to the service in _Cols, giving one row per attached
            ' tax with its id and name.
            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            tsql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If tsql.Open Then
                ' An empty result is still a success. For example, a service with no taxes gives
                ' RowCount 0, so _Eof is True and the method returns True with an empty table in
                ' _Data.
                _Eof = (tsql.RowCount <= 0)

                Clear()
                _Data.Tables.Add(tsql.Data)
                _MsgError = ""
                ' _Cols is reset after the query, so its key values are gone and must be set again
                ' before any keyed call.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, tsql.MSG_Error, "List")
                _MsgError = tsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista runs the same query as List but leaves _Data and _Cols alone. It returns an empty list
    ''' when the service has no taxes, and Nothing when the query fails to open or throws.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegServicioImpuesto)
        Try
            Dim tsql As New TQuery(_Transaccion.Conexion)
            Dim lstResultado As New List(Of TRegServicioImpuesto)
            tsql.Selected(New TField("B", "Impuesto_Id"))
            tsql.Selected(New TField("B", "Impuesto_Nombre"))

            tsql.From(New TFrom("PV_Servicio_Impuesto", "A", True))
            tsql.From(New TFrom("Impuesto", "B", True))

            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            tsql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_Id"))
            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If tsql.Open Then
                If tsql.RowCount > 0 Then
                    ' Each record gets only Impuesto_Id and Impuesto_Nombre; its other fields keep
                    ' the values a new TRegServicioImpuesto starts with.
                    lstResultado = (From A In tsql.Data.Rows
                             Select New TRegServicioImpuesto With {.Impuesto_Id = A("Impuesto_Id"),
                                                                          .Impuesto_Nombre = A("Impuesto_Nombre")}).ToList
                End If

            Else
                lstResultado = Nothing
            End If
            Return lstResultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The service is looked up by Emp_Id and Servicio_Id before linking. When it is not found,
    ''' TServicio's message is returned in _MsgError; otherwise Insert runs with its sales-tax
    ''' check.
    ''' </summary>
    Public Function GuardarImpuestoXServicio() As Boolean
        Try
            Dim _Servicio As New TServicio(_Transaccion.Conexion)
            _Servicio.Col.Emp_Id = _Cols.Emp_Id
            _Servicio.Col.Servicio_Id = _Cols.Servicio_Id
            If _Servicio.ListKey Then
                If Me.Insert Then
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = _Servicio.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This mirrors GuardarImpuestoXServicio, confirming the service exists before calling Remove.
    ''' </summary>
    Public Function EliminarImpuestoXServicio() As Boolean
        Try
            Dim _Servicio As New TServicio(_Transaccion.Conexion)
            _Servicio.Col.Emp_Id = _Cols.Emp_Id
            _Servicio.Col.Servicio_Id = _Cols.Servicio_Id
            If _Servicio.ListKey Then
                If Me.Remove Then
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = _Servicio.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the tax being added applies to sales and the service already has a sales
    ''' tax. For example, if the service holds tax 5 with Venta = True, adding tax 7
    ''' with Venta = True returns True and Insert refuses it. If the tax has Venta = False, no
    ''' existing taxes count. Any query failure is thrown to Insert.
    ''' </summary>
    Private Function ValidaTipoImpuesto() As Boolean
        Try
            Dim tsql As New TQuery(_Transaccion.Conexion)
            ' These stay False when the tax row is not found, so no conflict is reported then.
            Dim Aplica_Venta As Boolean = False
            Dim Aplica_Compra As Boolean = False

            tsql.Selected(New TField("A", "Impuesto_Aplica_Venta"))
            tsql.Selected(New TField("A", "Impuesto_Aplica_Compra"))
            tsql.From(New TFrom("Impuesto", "A", True))
            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Impuesto_Id))

            If tsql.Open Then
                If tsql.RowCount > 0 Then
                    Aplica_Venta = tsql.Data.Rows(0).Item("Impuesto_Aplica_Venta")
                    Aplica_Compra = tsql.Data.Rows(0).Item("Impuesto_Aplica_Compra")
                End If
            Else
                Throw New Exception(tsql.MSG_Error)
            End If

            ' A tax that does not apply to sales never conflicts. For example, tax 7 with
            ' Impuesto_Aplica_Venta False returns False here, and the second query is never run.
            If Not Aplica_Venta Then
                Return False
            End If

            ' The same query object is reused, so its earlier fields, tables and filters must be
            ' cleared first.
            tsql.Clear()

            tsql.Selected(New TField("A", "Impuesto_Id"))

            tsql.From(New TFrom("PV_Servicio_Impuesto", "A", True))
            tsql.From(New TFrom("Impuesto", "B", True))

            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
            tsql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            tsql.Where(New TField("B", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_Id"))
            ' Aplica_Venta is always True at this point, so this counts the service's linked taxes
            ' that apply to sales. This also catches re-adding the same tax: if tax 5 is already
            ' linked and is a sales tax, inserting tax 5 again returns True.
            tsql.Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(Aplica_Venta))

            If tsql.Open Then
                If tsql.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(tsql.MSG_Error)
            End If
        Catch ex As Exception
            ' The exception is rethrown unchanged, so Insert's Catch logs it and puts its message
            ' in _MsgError.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Only the first row of Tables(0) is read. Initialize runs first so that fields not selected
    ''' by ListKey, such as Impuesto_Nombre, do not keep values from an earlier load.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Servicio_Id = .Item("Servicio_Id")
            _Cols.Impuesto_Id = .Item("Impuesto_Id")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1 on every call; no method in this class calls it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
