' Maps the Eco_Articulo_Caracteristicas table onto the inherited table-manager contract; each row
' is a characteristic of an article within a company, with a name, a description and an order. The
' current record lives in _Cols, exposed as Col. Insert, Modify, Remove, ListKey and Lista take
' their keys and values from it, and ListKey fills it back through Record_Load.
' Caracteristicas_InsertaLDCOM and RemoveByArticulo take their keys as parameters, and ListFiltro
' takes them from a ParamFilter. The public methods catch failures, record them through Save_Msg
' and _MsgError, and return False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TEcoCaracteristicas
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared current record: write methods read their column values and keys from it, ListKey and
    ''' Record_Load write the found row into it, and Insert writes the new id back into it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Assigning replaces the whole record object, so later calls work on the caller's instance
    ''' rather than on a copy.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' On success the generated Caract_Id stays in Col for the caller to read. If the insert fails,
    ''' Col still holds the id that was tried.
    ''' </summary>
    Public Overrides Function Insert() As Boolean


        Try

            Dim I As New TInsert(_Transaccion.Conexion)
            ' The id is taken before the row is built. If GetNext_Identity throws because its MAX
            ' query failed, the Catch below turns that into False with the query's message.
            _Cols.Caracteristica_Id = GetNext_Identity()

            I.Table = "Eco_Articulo_Caracteristicas"

            I.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            I.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            I.Into("Caract_Nombre", New TValue(_Cols.Nombre))
            I.Into("Caract_Descripcion", New TValue(_Cols.Descripcion))
            I.Into("Caract_Id", New TValue(_Cols.Caracteristica_Id))
            I.Into("Caract_Orden", New TValue(_Cols.Orden))
            ' The update timestamp is the application's local clock, not a value stored in Col.
            I.Into("Caract_Fec_Actualizacion", New TValue(Now))

            If I.Execute Then
                Return True
            Else
                Save_Msg(Me, I.MSG_Error, "Insert")
                _MsgError = I.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Updates the row found by the full key of company, article and characteristic id. The article
    ''' is only used as a filter, so an article cannot be changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim U As New TUpdate(_Transaccion.Conexion)

            U.Table = "Eco_Articulo_Caracteristicas"

            ' Emp_Id is written with the same value it is filtered on below, so the company never
            ' changes.
            U.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            U.SetValue("Caract_Nombre", New TValue(_Cols.Nombre))
            U.SetValue("Caract_Descripcion", New TValue(_Cols.Descripcion))
            U.SetValue("Caract_Orden", New TValue(_Cols.Orden))
            U.SetValue("Caract_Fec_Actualizacion", New TValue(Now))

            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            U.Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caracteristica_Id))

            If U.Execute Then
                Return True
            Else
                Save_Msg(Me, U.MSG_Error, "Modify")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by company and Caract_Id only, without the article. For rows created by Insert, that
    ''' pair is unique because GetNext_Identity numbers ids per company.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim D As New TDelete(_Transaccion.Conexion)

            D.Table = "Eco_Articulo_Caracteristicas"

            D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            D.Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caracteristica_Id))

            If D.Execute Then
                Return True
            Else
                Save_Msg(Me, D.MSG_Error, "Remove")
                _MsgError = D.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads a single row by its full key into Col. It returns True only when at least one row
    ''' matched. If several rows match, Record_Load reads the first.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Caract_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.Selected(New TField("A", "Caract_Nombre"))
            Q.Selected(New TField("A", "Caract_Descripcion"))
            Q.Selected(New TField("A", "Caract_Orden"))
            Q.Selected(New TField("A", "Caract_Fec_Actualizacion"))
            Q.From(New TFrom("Eco_Articulo_Caracteristicas", "A"))

            Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Q.Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caracteristica_Id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads table 0, row 0 of _Data, so the query result has to end up
                    ' as the first table there.
                    _Data.Tables.Add(Q.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' After a miss, Col is reset, including the key just searched for, so callers
                    ' cannot reread the key from Col after a False result.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ignores Param and returns True without querying. ListFiltro is the method that applies a
    ''' ParamFilter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    '''''''''''''''''''''''''''''Inserta caracteristicas procedentes de LDCOM
    Public Function Caracteristicas_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCaracteristicas As List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)) As Boolean
        Try

            Dim U As New TUpdate(_Transaccion.Conexion)

            For Each drLin As WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas In pListaCaracteristicas

                ' The same TUpdate is reused for every item, so its previous table, values and
                ' filters have to be cleared first.
                U.Clear()

                U.Table = "Eco_Articulo_Caracteristicas"

                U.SetValue("Caract_Nombre", New TValue(drLin.Nombre))
                U.SetValue("Caract_Descripcion", New TValue(drLin.Descripcion))
                U.SetValue("Caract_Orden", New TValue(drLin.Orden))

                U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                U.Where(New TField("Caract_Id"), OperadoresFiltros.Igual, New TValue(drLin.Caract_Id))
                U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(drLin.Articulo_Id))

                If U.Execute Then
                    ' A successful update that matched no row is the only case that leads to an
                    ' insert. An update that fails returns False below and does not fall back to
                    ' an insert.
                    If U.RowAfected = 0 Then

                        'Si el update no ha modificado ninguna fila insertamos la caracteristica

                        Dim I As New TInsert(_Transaccion.Conexion)
                        I.Table = "Eco_Articulo_Caracteristicas"
                        I.Into("Emp_Id", New TValue(pEmp_Id))
                        I.Into("Articulo_Id", New TValue(drLin.Articulo_Id))
                        I.Into("Caract_Id", New TValue(drLin.Caract_Id))
                        I.Into("Caract_Nombre", New TValue(drLin.Nombre))
                        I.Into("Caract_Descripcion", New TValue(drLin.Descripcion))
                        I.Into("Caract_Orden", New TValue(drLin.Orden))

                        If Not I.Execute Then
                            Save_Msg(Me, I.MSG_Error, "Insert")
                            _MsgError = I.MSG_Error
                            Return False
                        End If
                    End If

                Else
                    Save_Msg(Me, U.MSG_Error, "Modify")
                    _MsgError = U.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '''''''''''''''''''''''''''''Borrar todos las caracteristicas de un articulo
    Public Function RemoveByArticulo(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try

            Dim D As New TDelete(_Transaccion.Conexion)

            D.Table = "Eco_Articulo_Caracteristicas"

            D.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))


            If D.Execute Then
                Return True
            Else
                Save_Msg(Me, D.MSG_Error, "Remove")
                _MsgError = D.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the characteristics of Param.Empresa ordered by name. TipoFiltro chooses an extra
    ''' condition: a name match, an exact id match, or none for any other value. Returns Nothing,
    ''' not an empty list, when there are no rows, when the query fails, or when an exception
    ''' occurs, so callers must test for Nothing.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas)
        Try

            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim LineasTCaracteristicas As New List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas)



            ' The aliases Id, Nombre, Descripcion, Orden and Articulo are the keys the loop below
            ' reads from each row, so they must stay in step with it.
            Q.Selected(New TField("A", "Caract_Id", "Id"))
            Q.Selected(New TField("A", "Caract_Nombre", "Nombre"))
            Q.Selected(New TField("A", "caract_descripcion", "Descripcion"))
            Q.Selected(New TField("A", "Caract_Orden", "Orden"))
            Q.Selected(New TField("A", "Articulo_Id", "Articulo"))

            Q.From(New TFrom("Eco_Articulo_Caracteristicas", "A"))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = AccesoTablas.TParam.FilterName Then
                Q.Where(New TField("A", "Caract_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.FilterCodigo Then
                ' For the code filter, the value compared with Caract_Id is taken from
                ' Param.Nombre.
                Q.Where(New TField("A", "Caract_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            Q.OrdenBy(New TField("A", "Caract_Nombre"), TipoOrden.Ascendente)


            If Q.Open Then
                If Q.RowCount > 0 Then
                    Dim Caracteristicas As DataRow

                    ' Each row becomes a new record object. Emp_Id is not selected, so it is left
                    ' at the record's default value.
                    For Each Caracteristicas In Q.Data.Rows

                        Dim Caracteristica As New WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas

                        Caracteristica.Caracteristica_Id = Caracteristicas("Id")
                        Caracteristica.Nombre = Caracteristicas("Nombre")
                        Caracteristica.Descripcion = Caracteristicas("Descripcion")
                        Caracteristica.Articulo_Id = Caracteristicas("Articulo")
                        Caracteristica.Orden = Caracteristicas("Orden")

                        LineasTCaracteristicas.Add(Caracteristica)


                    Next Caracteristicas
                Else
                    LineasTCaracteristicas = Nothing
                End If
            Else
                LineasTCaracteristicas = Nothing
            End If

            Return LineasTCaracteristicas

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every characteristic of the article and company held in Col, in the order the database
    ''' returns them. Like ListFiltro, it returns Nothing when there are no rows or on any failure.
    ''' </summary>
    Public Function Lista() As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas)
        Try

            Dim Q As New TQuery(_Transaccion.Conexion)
            Dim LineasTCaracteristicas As New List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas)



            Q.Selected(New TField("A", "Caract_Id", "Id"))
            Q.Selected(New TField("A", "Caract_Nombre", "Nombre"))
            Q.Selected(New TField("A", "caract_descripcion", "Descripcion"))
            Q.Selected(New TField("A", "Caract_Orden", "Orden"))
            Q.Selected(New TField("A", "Articulo_Id", "Articulo"))

            Q.From(New TFrom("Eco_Articulo_Caracteristicas", "A"))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' This filter is written without the A alias, while the company filter above uses it.
            Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    Dim Caracteristicas As DataRow

                    For Each Caracteristicas In Q.Data.Rows

                        Dim Caracteristica As New WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas

                        Caracteristica.Caracteristica_Id = Caracteristicas("Id")
                        Caracteristica.Nombre = Caracteristicas("Nombre")
                        Caracteristica.Descripcion = Caracteristicas("Descripcion")
                        Caracteristica.Articulo_Id = Caracteristicas("Articulo")
                        Caracteristica.Orden = Caracteristicas("Orden")

                        LineasTCaracteristicas.Add(Caracteristica)


                    Next Caracteristicas
                Else
                    LineasTCaracteristicas = Nothing
                End If
            Else
                LineasTCaracteristicas = Nothing
            End If

            Return LineasTCaracteristicas

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of _Data into Col after Initialize clears it. Only Caract_Nombre is
    ''' mapped from DBNull to an empty string; the other columns are assigned as read.
    ''' Caract_Fec_Actualizacion is selected by ListKey but not copied.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Caracteristica_Id = .Item("Caract_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Descripcion = .Item("Caract_Descripcion")
            _Cols.Orden = .Item("Caract_Orden")

            _Cols.Nombre = IIf(IsDBNull(.Item("Caract_Nombre")) = False, .Item("Caract_Nombre"), "")

        End With


    End Sub

    ''' <summary>
    ''' Ids are numbered per company, not per article: the highest Caract_Id of the company plus
    ''' one. For example, a highest id of 41 gives 42. A company with no rows gives 1; a failed
    ''' query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        ' Runs on the caller's transaction connection, so the MAX query and the insert that
        ' follows it share that connection.
        Dim Q As New TQuery(_Transaccion.Conexion)

        Q.Selected(New TMax(New TField("A", "Caract_Id"), "Maximo"))
        Q.From(New TFrom("Eco_Articulo_Caracteristicas", "A"))
        Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Q.Open Then
            ' MAX over no matching rows still returns one row whose value is NULL, which is how a
            ' company without rows is detected.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) = True Then
                Return 1
            Else
                Return Q.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws instead of returning a flag. Insert, its caller here, catches the exception
            ' and reports it through _MsgError.
            Throw New Exception(Q.MSG_Error)
        End If

    End Function


End Class
