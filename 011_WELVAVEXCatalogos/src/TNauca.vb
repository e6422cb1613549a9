' Manages rows of the Nauca table, each keyed by company id and Nauca id, through one current
' record held in Col. Callers fill Col and then call Insert, Modify or Remove. The ListKey-style
' lookups put the query result into the shared _Data set and copy its first row back into Col
' through Record_Load. List and Lista run the same filtered query, ordered by name: List keeps the
' rows in _Data, and Lista returns them as new TRegNauca objects. Most failures are passed to
' Metodos.Save_Msg and left in _MsgError, while GetNext_Identity throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TNauca
    Inherits TManagerTable

    ''' <summary>
    ''' The current record. Its Emp_Id and Nauca_Id feed the Where clauses of every single-row read
    ''' and write. Lookups overwrite it and List resets it, so read values out of it before the next
    ''' call.
    ''' </summary>
    Private _Cols As New TRegNauca

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegNauca
        Get
            Return _Cols
        End Get
        Set(value As TRegNauca)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Checks for an existing row with the same company and Nauca id, and inserts only when none is
    ''' found. When exactly one row matches, it returns False with _MsgError set to "Codigo ya
    ''' existe" and nothing is written.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim QR As New TQuery(_Transaccion.Conexion)

            ' Selecting the constant 1 is enough here, because only the row count of the key
            ' lookup is used.
            QR.Selected(New TField("1"))
            QR.From(New TFrom("Nauca", True))
            QR.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QR.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))

            If QR.Open Then
                If QR.RowCount = 1 Then
                    _MsgError = "Codigo ya existe"
                    Return False
                End If
            Else
                ' The label "Select" passed to Save_Msg tells a failed existence query apart from
                ' a failed insert, which uses "Insert".
                Metodos.Save_Msg(Me, QR.MSG_Error, "Select")
                _MsgError = QR.MSG_Error
                Return False
            End If

            Dim IN_Q As New TInsert(_Transaccion.Conexion)

            IN_Q.Table = "Nauca"
            ' Both key columns come from Col and must be set before calling Insert, since the
            ' duplicate check above filters on the same two values.
            IN_Q.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            IN_Q.Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
            IN_Q.Into("Nauca_Nombre", New TValue(_Cols.Nombre))
            IN_Q.Into("Nauca_Advalorem", New TValue(_Cols.Advalorem))
            IN_Q.Into("Nauca_Ley", New TValue(_Cols.Ley))
            IN_Q.Into("Nauca_Otro", New TValue(_Cols.Otro))
            IN_Q.Into("Nauca_Selectivo", New TValue(_Cols.Selectivo))
            IN_Q.Into("Nauca_Sobretasa", New TValue(_Cols.Sobretasa))
            IN_Q.Into("Nauca_Venta", New TValue(_Cols.Venta))
            ' The update stamp is taken from Now, the local clock at the moment of the call, not
            ' from the database server.
            IN_Q.Into("Nauca_Fec_Actualizacion", New TValue(Now))


            If IN_Q.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, IN_Q.MSG_Error, "Insert")
                _MsgError = IN_Q.MSG_Error
                Return False
            End If

        Catch ex As Exception

            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rewrites every non-key column of the row matching Col's Emp_Id and Nauca_Id, and refreshes
    ''' the update stamp. The key columns themselves are never changed here. The return value
    ''' reflects only Execute's result. No count of affected rows is read.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim UP_Q As New TUpdate(_Transaccion.Conexion)

            UP_Q.Table = "Nauca"
            UP_Q.SetValue("Nauca_Nombre", New TValue(_Cols.Nombre))
            UP_Q.SetValue("Nauca_Advalorem", New TValue(_Cols.Advalorem))
            UP_Q.SetValue("Nauca_Ley", New TValue(_Cols.Ley))
            UP_Q.SetValue("Nauca_Otro", New TValue(_Cols.Otro))
            UP_Q.SetValue("Nauca_Selectivo", New TValue(_Cols.Selectivo))
            UP_Q.SetValue("Nauca_Sobretasa", New TValue(_Cols.Sobretasa))
            UP_Q.SetValue("Nauca_Venta", New TValue(_Cols.Venta))
            UP_Q.SetValue("Nauca_Fec_Actualizacion", New TValue(Now))
            UP_Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            UP_Q.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))

            If UP_Q.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, UP_Q.MSG_Error, "Modify")
                _MsgError = UP_Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching Col's company and Nauca id. Only those two fields of Col matter for
    ''' this call.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim DL_Q As New TDelete(_Transaccion.Conexion)
            DL_Q.Table = "Nauca"
            DL_Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DL_Q.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))

            If DL_Q.Execute Then
                Return True
            Else
                Metodos.Save_Msg(Me, DL_Q.MSG_Error, "Remove")
                _MsgError = DL_Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for Col's Emp_Id and Nauca_Id into _Data and then into Col. When
    ''' nothing matches, it returns False with "No hay datos", sets _Eof and resets Col. A query
    ''' failure also returns False, but _Eof and Col are left as they were.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim SL_QRY As New TQuery(_Transaccion.Conexion)

            SL_QRY.Selected(New TField("A", "Emp_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Nombre"))
            SL_QRY.Selected(New TField("A", "Nauca_Advalorem"))
            SL_QRY.Selected(New TField("A", "Nauca_Ley"))
            SL_QRY.Selected(New TField("A", "Nauca_Otro"))
            SL_QRY.Selected(New TField("A", "Nauca_Selectivo"))
            SL_QRY.Selected(New TField("A", "Nauca_Sobretasa"))
            SL_QRY.Selected(New TField("A", "Nauca_Venta"))


            SL_QRY.From(New TFrom("Nauca", "A", True))
            SL_QRY.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SL_QRY.Where(New TField("Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))

            If SL_QRY.Open Then
                If SL_QRY.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the new result must be the first
                    ' table. Clear runs before the Add for that reason.
                    Me.Clear()
                    _Data.Tables.Add(SL_QRY.Data)
                    Call Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' Resetting Col on a miss keeps the old record's values from being mistaken
                    ' for a hit.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SL_QRY.MSG_Error, "ListKey")
                _MsgError = SL_QRY.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the same result as ListKey. The only difference in the query is that the Where columns
    ''' are qualified with the alias A.
    ''' </summary>
    Public Function ListKeyCalculo() As Boolean

        Try

            Dim SL_QRY As New TQuery(_Transaccion.Conexion)

            SL_QRY.Selected(New TField("A", "Emp_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Nombre"))
            SL_QRY.Selected(New TField("A", "Nauca_Advalorem"))
            SL_QRY.Selected(New TField("A", "Nauca_Ley"))
            SL_QRY.Selected(New TField("A", "Nauca_Otro"))
            SL_QRY.Selected(New TField("A", "Nauca_Selectivo"))
            SL_QRY.Selected(New TField("A", "Nauca_Sobretasa"))
            SL_QRY.Selected(New TField("A", "Nauca_Venta"))


            SL_QRY.From(New TFrom("Nauca", "A", True))
            SL_QRY.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SL_QRY.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Nauca_Id))

            If SL_QRY.Open Then
                If SL_QRY.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(SL_QRY.Data)
                    Call Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SL_QRY.MSG_Error, "ListKeyCalculo")
                _MsgError = SL_QRY.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up by company and exact Nauca_Nombre instead of by id. When several rows share the
    ''' name, all of them stay in _Data, but only Rows(0) is copied into Col by Record_Load.
    ''' </summary>
    Public Function ListKeyCalculoNombre() As Boolean

        Try

            Dim SL_QRY As New TQuery(_Transaccion.Conexion)

            SL_QRY.Selected(New TField("A", "Emp_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Id"))
            SL_QRY.Selected(New TField("A", "Nauca_Nombre"))
            SL_QRY.Selected(New TField("A", "Nauca_Advalorem"))
            SL_QRY.Selected(New TField("A", "Nauca_Ley"))
            SL_QRY.Selected(New TField("A", "Nauca_Otro"))
            SL_QRY.Selected(New TField("A", "Nauca_Selectivo"))
            SL_QRY.Selected(New TField("A", "Nauca_Sobretasa"))
            SL_QRY.Selected(New TField("A", "Nauca_Venta"))


            SL_QRY.From(New TFrom("Nauca", "A", True))
            SL_QRY.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SL_QRY.Where(New TField("A", "Nauca_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

            If SL_QRY.Open Then
                If SL_QRY.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(SL_QRY.Data)
                    Call Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, SL_QRY.MSG_Error, "ListKeyCalculo")
                _MsgError = SL_QRY.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the rows of Param.Empresa, filtered by one id or by a set of names, in
    ''' ascending name order. The call returns True even when no row matches; _Eof then carries the
    ''' empty case. Col is reset rather than loaded.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim QR As New TQuery(_Transaccion.Conexion)

            ' The aliases Id and Nombre rename these columns in the result, and Lista reads them
            ' under those names.
            QR.Selected(New TField("A", "Nauca_Id", "Id"))
            QR.Selected(New TField("A", "Nauca_Nombre", "Nombre"))
            QR.Selected(New TField("A", "Nauca_Advalorem"))
            QR.Selected(New TField("A", "Nauca_Ley"))
            QR.Selected(New TField("A", "Nauca_Otro"))
            QR.Selected(New TField("A", "Nauca_Selectivo"))
            QR.Selected(New TField("A", "Nauca_Sobretasa"))
            QR.Selected(New TField("A", "Nauca_Venta"))

            QR.From(New TFrom("Nauca", "A", True))
            QR.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Any TipoFiltro other than Id_String or Nombre adds no second filter, so every row of
            ' the company is listed.
            If Param.TipoFiltro = TParam.Id_String Then
                QR.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(Param.Id_String))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' The En operator with TConjunto matches names against a set built from
                ' Param.Nombre, rather than comparing with a single value.
                QR.Where(New TField("A", "Nauca_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            QR.OrdenBy(New TField("A", "Nauca_Nombre"), TipoOrden.Ascendente)

            If QR.Open Then
                ' For example, a query returning 0 rows sets _Eof to True while the method still
                ' returns True.
                _Eof = QR.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(QR.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, QR.MSG_Error, "List")
                _MsgError = QR.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List and maps each row to a new TRegNauca. No matches give an empty
    ''' list, while a failure gives Nothing with _MsgError set. Emp_Id is not selected, so the
    ''' returned items do not have it filled in from the query.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNauca)

        Try
            Dim QR As New TQuery(_Transaccion.Conexion)
            Dim LITAUXList As New List(Of TRegNauca)

            QR.Selected(New TField("A", "Nauca_Id", "Id"))
            QR.Selected(New TField("A", "Nauca_Nombre", "Nombre"))
            QR.Selected(New TField("A", "Nauca_Advalorem"))
            QR.Selected(New TField("A", "Nauca_Ley"))
            QR.Selected(New TField("A", "Nauca_Otro"))
            QR.Selected(New TField("A", "Nauca_Selectivo"))
            QR.Selected(New TField("A", "Nauca_Sobretasa"))
            QR.Selected(New TField("A", "Nauca_Venta"))

            QR.From(New TFrom("Nauca", "A", True))
            QR.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id_String Then
                QR.Where(New TField("A", "Nauca_Id"), OperadoresFiltros.Igual, New TValue(Param.Id_String))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                QR.Where(New TField("A", "Nauca_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            QR.OrdenBy(New TField("A", "Nauca_Nombre"), TipoOrden.Ascendente)

            If QR.Open Then

                ' Values are assigned exactly as read, with none of the DBNull defaults that
                ' Record_Load applies. Any conversion error lands in the Catch, and the method
                ' then returns Nothing.
                LITAUXList = (From DB In QR.Data.Rows
                              Select New TRegNauca With {
                                      .Nauca_Id = DB("Id"),
                                      .Nombre = DB("Nombre"),
                                      .Advalorem = DB("Nauca_Advalorem"),
                                      .Ley = DB("Nauca_Ley"),
                                      .Otro = DB("Nauca_Otro"),
                                      .Selectivo = DB("Nauca_Selectivo"),
                                      .Sobretasa = DB("Nauca_Sobretasa"),
                                      .Venta = DB("Nauca_Venta")
                                  }).ToList
            Else
                ' Throwing sends a query failure through the same Catch as other errors, so it is
                ' also logged and answered with Nothing.
                Throw New Exception(QR.MSG_Error)
            End If

            Return LITAUXList
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies row 0 of table 0 into a freshly initialized Col. NULL name becomes an empty string
    ''' and NULL rates become 0. Emp_Id goes through CInt, while Nauca_Id is taken as stored. It
    ''' needs at least one row, which the ListKey-style callers check before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()


        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Nauca_Id = .Item("Nauca_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nauca_Nombre")), .Item("Nauca_Nombre"), "")
            ' For example, a NULL Nauca_Advalorem yields Advalorem 0 rather than an exception. IIf
            ' evaluates both branches, which is harmless here because each branch is only a field
            ' read.
            _Cols.Advalorem = IIf(Not IsDBNull(.Item("Nauca_Advalorem")), .Item("Nauca_Advalorem"), 0)
            _Cols.Ley = IIf(Not IsDBNull(.Item("Nauca_Ley")), .Item("Nauca_Ley"), 0)
            _Cols.Otro = IIf(Not IsDBNull(.Item("Nauca_Otro")), .Item("Nauca_Otro"), 0)
            _Cols.Selectivo = IIf(Not IsDBNull(.Item("Nauca_Selectivo")), .Item("Nauca_Selectivo"), 0)
            _Cols.Sobretasa = IIf(Not IsDBNull(.Item("Nauca_Sobretasa")), .Item("Nauca_Sobretasa"), 0)
            _Cols.Venta = IIf(Not IsDBNull(.Item("Nauca_Venta")), .Item("Nauca_Venta"), 0)
        End With

    End Sub

    ''' <summary>
    ''' Returns one more than the largest Nauca_id in Col's company, with the id compared as an
    ''' integer. Ids "7" and "12" give 13. A text comparison would pick "7" and give 8. Unlike the
    ''' other methods, a query failure here is thrown to the caller after being logged.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim MX_Q As New TQuery(_Transaccion.Conexion)
        MX_Q.Selected(New TMax(New TConvertToInt(New TField("A", "Nauca_id")), "Maximo"))
        MX_Q.From(New TFrom("Nauca", "A", True))
        MX_Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If MX_Q.Open Then
            ' MAX over no rows gives NULL, so a company with no Nauca rows starts at 1.
            If IsDBNull(MX_Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return MX_Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Metodos.Save_Msg(Me, MX_Q.MSG_Error, "GetNext_Identity")
            _MsgError = MX_Q.MSG_Error
            Throw New Exception(MX_Q.MSG_Error)
        End If

    End Function

End Class
