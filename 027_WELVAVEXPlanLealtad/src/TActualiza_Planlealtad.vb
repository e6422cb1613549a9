' Two table managers built on TManagerTable read and write rows of two company-scoped tables: one
' linking a card wallet id to a laboratorio, and a catalog of colors. Each keeps the current row
' in Col; callers fill it before Insert, Modify or Remove, and those methods copy its values into
' TInsert, TUpdate or TDelete builders on the connection held by _Transaccion. A failure is
' reported by returning False or Nothing, after logging it through Save_Msg and storing the text
' in _MsgError. For colors, ListKey and List fill _Data and _Eof; ListKey also refills Col through
' Record_Load, while Insert first asks GetNext_Identity for a new id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Namespace WELVAVEX.PlanLealtad

    ''' <summary>
    ''' Maps rows of Monedero_Tarjeta_X_Laboratorio, where a row is identified by the three columns
    ''' Emp_Id, MonederoTarj_Id and Laboratorio_Id together; Modify and Remove filter on all three.
    ''' </summary>
    Public Class TMonederoTarjetaXLaboratorio
        Inherits TManagerTable

        ''' <summary>
        ''' Current record; Insert, Modify and Remove read every key and value from here, so it must
        ''' be fully set before calling them.
        ''' </summary>
        Private _Cols As New TregMonederoTarjetaXLaboratorio

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Property Col() As TRegMonederoTarjetaXLaboratorio
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegMonederoTarjetaXLaboratorio)
                _Cols = value
            End Set
        End Property
        ''' <summary>
        ''' Writes one row from _Cols and returns True on success; on a builder error or an
        ''' exception it returns False with the text in _MsgError.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Dim Exito As Boolean
            Try
                Dim Insertar As TInsert = New TInsert(_Transaccion.Conexion)
                Insertar.Table = "Monedero_Tarjeta_X_Laboratorio"

                Insertar.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Insertar.Into("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_Id))
                Insertar.Into("Laboratorio_Id", New TValue(_Cols.Laboratorio_Id))
                Insertar.Into("MTXL_Tarjeta", New TValue(_Cols.MTXL_Tarjeta))
                ' Passed as a TField rather than a TValue, so the date comes from the database
                ' server's Getdate() rather than the client clock.
                Insertar.Into("MTXL_Fec_Actualizacion", New TField("Getdate()"))

                If Insertar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Insertar.MSG_Error, "Insert")
                    _MsgError = Insertar.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' The Where uses the same three values that SetValue writes back to MonederoTarj_Id and
        ''' Laboratorio_Id, so in effect only MTXL_Tarjeta and the update date change. Moving a row
        ''' to another key needs Remove followed by Insert.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Dim Exito As Boolean
            Try
                Dim Modificar As New TUpdate(_Transaccion.Conexion)

                Modificar.Table = "Monedero_Tarjeta_X_Laboratorio"

                Modificar.SetValue("MonederoTarj_Id", New TValue(_Cols.MonederoTarj_Id))
                Modificar.SetValue("Laboratorio_Id", New TValue(_Cols.Laboratorio_Id))
                Modificar.SetValue("MTXL_Tarjeta", New TValue(_Cols.MTXL_Tarjeta))
                Modificar.SetValue("MTXL_Fec_Actualizacion", New TField("Getdate()"))
                ' All three key parts are required; with Emp_Id alone every row of the company
                ' would match.
                Modificar.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Modificar.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_Id))
                Modificar.Where(New TField("Laboratorio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Laboratorio_Id))

                If Modificar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Modificar.MSG_Error, "Modify")
                    _MsgError = Modificar.MSG_Error
                    Exito = False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' Deletes at most the rows matching the full three-part key taken from _Cols.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Dim Exito As Boolean
            Try
                Dim Eliminar As New TDelete(_Transaccion.Conexion)

                Eliminar.Table = "Monedero_Tarjeta_X_Laboratorio"

                Eliminar.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Eliminar.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.MonederoTarj_Id))
                Eliminar.Where(New TField("Laboratorio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Laboratorio_Id))
                If Eliminar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Eliminar.MSG_Error, "Remove")
                    _MsgError = Eliminar.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        Public Overrides Function ListKey() As Boolean
            'Las primary key's son para editar una tabla, ojo no confundir con el ListKey original
            Try
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try

                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns every row for one company and wallet card id, one record per laboratorio,
        ''' without touching _Data or _Cols. No match gives an empty list, while a failed query or
        ''' an exception gives Nothing with _MsgError set, so callers must check for Nothing before
        ''' counting.
        ''' </summary>
        Public Function Lista(ByVal pEmp_Id As Integer, ByRef pMonederoTarj_Id As String) As List(Of TRegMonederoTarjetaXLaboratorio)
            Dim List As New List(Of TRegMonederoTarjetaXLaboratorio)
            Try

                Dim qry As New TQuery(_Transaccion.Conexion)
                qry.Selected(New TField("A", "Emp_Id"))
                qry.Selected(New TField("A", "MonederoTarj_Id"))
                qry.Selected(New TField("A", "Laboratorio_Id"))
                qry.Selected(New TField("A", "MTXL_Tarjeta"))
                qry.Selected(New TField("A", "MTXL_Fec_Actualizacion"))

                qry.From(New TFrom("Monedero_Tarjeta_X_Laboratorio", "A", True))
                qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                qry.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pMonederoTarj_Id))

                If qry.Open Then
                    For Each rowData As DataRow In qry.Data.Rows
                        Dim reg As New TRegMonederoTarjetaXLaboratorio
                        ' These conversions do not check for DBNull; a null in any column raises,
                        ' is caught below, and turns the whole result into Nothing.
                        reg.Emp_Id = CInt(rowData("Emp_Id"))
                        reg.MonederoTarj_Id = CStr(rowData("MonederoTarj_Id"))
                        reg.Laboratorio_Id = CInt(rowData("Laboratorio_Id"))
                        reg.MTXL_Tarjeta = CStr(rowData("MTXL_Tarjeta"))
                        reg.MTXL_Fec_Actualizacion = CDate(rowData("MTXL_Fec_Actualizacion"))
                        List.Add(reg)
                    Next

                    Return List
                Else
                    Save_Msg(Me, qry.MSG_Error, "Lista")
                    _MsgError = qry.MSG_Error
                    Return Nothing
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Copies the first row of the first table in _Data into _Cols, so it needs _Data to hold
        ''' at least one row. Initialize runs first so no value from a previous record survives.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()

            With _Data.Tables(0).Rows(0)
                _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                _Cols.MonederoTarj_Id = CStr(.Item("MonederoTarj_Id"))
                _Cols.Laboratorio_Id = CInt(.Item("Laboratorio_Id"))
                _Cols.MTXL_Tarjeta = CStr(.Item("MTXL_Tarjeta"))
                _Cols.MTXL_Fec_Actualizacion = CDate(IIf(Not IsDBNull(.Item("MTXL_Fec_Actualizacion")), .Item("MTXL_Fec_Actualizacion"), ""))
            End With
        End Sub

        Protected Overrides Function GetNext_Identity() As Long
            Try
                Return 1
            Catch ex As Exception
                Return -1
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Maps Exp_Color, a per-company list of colors keyed by Emp_id and Color_id, with ids
    ''' generated per company by GetNext_Identity.
    ''' </summary>
    Public Class TColor_PL
        Inherits TManagerTable

        ''' <summary>
        ''' Current record; Emp_id must be set before Insert, since id generation filters on it.
        ''' </summary>
        Private _Cols As New TRegColor_PL

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Public Property Col() As TRegColor_PL
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegColor_PL)
                _Cols = value
            End Set
        End Property

        ''' <summary>
        ''' Any Color_id the caller set is replaced by a generated one, so after a successful insert
        ''' Col.Color_id holds the new id. Unlike the other table, the date here is the client's
        ''' Now() passed as a value.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Dim Exito As Boolean
            Try
                Dim Insertar As TInsert = New TInsert(_Transaccion.Conexion)
                Insertar.Table = "Exp_Color"

                ' Done before Execute; if the MAX query fails, GetNext_Identity throws and the
                ' Catch returns False with nothing inserted.
                _Cols.Color_id = CInt(GetNext_Identity())
                Insertar.Into("Emp_id", New TValue(_Cols.Emp_id))
                Insertar.Into("Color_id", New TValue(_Cols.Color_id))
                Insertar.Into("Color_Nombre", New TValue(_Cols.Nombre))
                Insertar.Into("Color_Fec_Actualizacion", New TValue(Now()))

                If Insertar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Insertar.MSG_Error, "Insert")
                    _MsgError = Insertar.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' Only the name and the update date change; Emp_id and Color_id in _Cols select the row
        ''' and are never rewritten.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Dim Exito As Boolean
            Try
                Dim Modificar As New TUpdate(_Transaccion.Conexion)
                Modificar.Table = "Exp_Color"

                Modificar.SetValue("Color_Nombre", New TValue(_Cols.Nombre))
                Modificar.SetValue("Color_Fec_Actualizacion", New TValue(Now()))
                Modificar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Modificar.Where(New TField("Color_id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_id))
                If Modificar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Modificar.MSG_Error, "Modify")
                    _MsgError = Modificar.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' Deletes the row matching Emp_id and Color_id from _Cols.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Dim Exito As Boolean
            Try
                Dim Eliminar As New TDelete(_Transaccion.Conexion)

                Eliminar.Table = "Exp_Color"

                Eliminar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Eliminar.Where(New TField("Color_id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_id))
                If Eliminar.Execute Then
                    Exito = True
                Else
                    Save_Msg(Me, Eliminar.MSG_Error, "Remove")
                    _MsgError = Eliminar.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' Loads one color by Emp_id and Color_id into _Data and then into _Cols. False has two
        ''' meanings: with _Eof True the key was simply not found and _Cols is reset; with _Eof
        ''' unchanged the query itself failed.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            'Las primary key's son para editar una tabla, ojo no confundir con el ListKey original
            Dim Exito As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("A", "Emp_id"))
                Query.Selected(New TField("A", "Color_id"))
                Query.Selected(New TField("A", "Color_Nombre"))
                Query.From(New TFrom("Exp_Color", "A", True))
                Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Query.Where(New TField("Color_id"), OperadoresFiltros.Igual, New TValue(_Cols.Color_id))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before Add so the new result becomes Tables(0), the table
                        ' Record_Load reads.
                        Clear()
                        _Data.Tables.Add(Query.Data)
                        Record_Load()
                        Exito = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Exito = False
                    End If
                Else
                    Save_Msg(Me, Query.MSG_Error, "ListKey")
                    _MsgError = Query.MSG_Error
                    Exito = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function
        ''' <summary>
        ''' Lists the company's colors ordered by name, filtered by name, by id, or not at all when
        ''' TipoFiltro is neither. The columns are aliased Id and Nombre, so Record_Load, which
        ''' reads Color_id and Color_Nombre, cannot be used on this result; _Cols is reset instead.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Dim Exito As Boolean
            Try
                Dim Query As New TQuery(_Transaccion.Conexion)

                Query.Selected(New TField("A", "Color_id", "Id"))
                Query.Selected(New TField("A", "Color_Nombre", "Nombre"))
                Query.From(New TFrom("Exp_Color", "A", True))
                Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Nombre Then
                    ' Parecido with a TConjunto builds the partial-name match used by the name
                    ' search.
                    Query.Where(New TField("A", "Color_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    Query.Where(New TField("A", "Color_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                Query.OrdenBy(New TField("A", "Color_Nombre"), TipoOrden.Ascendente)

                If Query.Open Then
                    ' Success does not imply data: zero rows still returns True with _Eof set,
                    ' e.g. 0 rows gives _Eof = True.
                    _Eof = (Query.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Exito = True
                Else
                    Save_Msg(Me, Query.MSG_Error, "List")
                    _MsgError = Query.MSG_Error
                    Exito = False
                End If

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Exito = False
            End Try
            Return Exito
        End Function

        ''' <summary>
        ''' Returns the company's colors as records holding only Color_id and Nombre from the
        ''' aliased columns; Emp_id is not filled and no order is requested. No match gives an empty
        ''' list, a failed query or an exception gives Nothing.
        ''' </summary>
        Public Function Lista(ByVal pEmp_Id As Integer) As List(Of TRegColor_PL)
            Try

                Dim qry As New TQuery(_Transaccion.Conexion)
                Dim List As New List(Of TRegColor_PL)

                qry.Selected(New TField("A", "Color_id", "Id"))
                qry.Selected(New TField("A", "Color_Nombre", "Nombre"))

                qry.From(New TFrom("Exp_Color", "A", True))

                qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

                If qry.Open Then
                    For Each rowData As DataRow In qry.Data.Rows
                        Dim reg As New TRegColor_PL
                        reg.Color_id = CInt(rowData("Id"))
                        reg.Nombre = CStr(rowData("Nombre"))
                        List.Add(reg)
                    Next
                Else
                    List = Nothing
                End If

                Return List

            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the columns by their unaliased names, which only the ListKey query produces. A
        ''' null Color_Nombre becomes an empty string, while null ids are not handled.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()

            With _Data.Tables(0).Rows(0)
                _Cols.Emp_id = CInt(.Item("Emp_id"))
                _Cols.Color_id = CInt(.Item("Color_id"))
                _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Color_Nombre")), .Item("Color_Nombre"), ""))
            End With
        End Sub

        ''' <summary>
        ''' Next Color_id for the company in _Cols.Emp_id, taken as MAX(Color_id) + 1. Example: if
        ''' the company's highest id is 7, this returns 8. With no rows MAX is NULL and the result
        ''' is 1; a failed query throws with its error.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TMax(New TField("A", "Color_id"), "Maximo"))
            Query.From(New TFrom("Exp_Color", "A", True))
            ' The maximum is taken per company, so the same Color_id can appear under different
            ' Emp_id values.
            Query.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            If Query.Open Then
                If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return CLng(Query.Data.Rows(0).Item("Maximo") + 1)
                End If
            Else
                Throw New Exception(Query.MSG_Error)
            End If
        End Function

    End Class

End Namespace
