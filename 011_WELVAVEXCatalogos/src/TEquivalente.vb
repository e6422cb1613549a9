Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Data access for Articulo_Equivalente rows, keyed by Emp_Id, Articulo_Id and Equivalente_Id.
''' Every statement runs on _Transaccion.Conexion, and only Modify opens its own transaction.
''' </summary>
Public Class TEquivalente
    Inherits TManagerTable

    Private _Cols As New TRegEquivalente
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEquivalente
        Get
            Return _Cols
        End Get
        Set(value As TRegEquivalente)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim InsertSql As New TInsert(_Transaccion.Conexion)
            InsertSql.Table = "Articulo_Equivalente"

            InsertSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            InsertSql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            InsertSql.Into("Equivalente_Id", New TValue(_Cols.Equivalente_Id))
            InsertSql.Into("Equivalente_Principal", New TValue(_Cols.Principal))
            ' Insert stamps the time from the application's clock, while Modify and
            ' Modificar_Principal use the server's Getdate().
            InsertSql.Into("Articulo_Fec_Actualizacion", New TValue(Now()))

            If InsertSql.Execute Then

                If _Cols.Principal Then
                    Dim data As New TArticulo(_Transaccion.Conexion)
                    If Not data.Modificar_Codigo_Principal(_Cols.Articulo_Id, _Cols.Equivalente_Id) Then
                        Return False
                    End If
                End If

                Return True
            End If

            Save_Msg(Me, InsertSql.MSG_Error, "Insert")
            _MsgError = InsertSql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' When this row becomes principal, the flags on the product's rows are cleared first. The
    ''' update below then sets this row's flag, so clearing must come first or it would wipe the new
    ''' mark.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            _Transaccion.BeginTransaction()

            If _Cols.Principal Then
                If Not Modificar_Principal() Then Throw New Exception(_MsgError)
            End If


            'Desmarco principal de registros previos


            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Articulo_Equivalente"

            update.SetValue("Equivalente_Principal", New TValue(_Cols.Principal))
            update.SetValue("Articulo_Fec_Actualizacion", New TField("Getdate()"))

            update.Where(New TField("Equivalente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Equivalente_Id))

            If update.Execute Then

                If _Cols.Principal Then
                    Dim data As New TArticulo(_Transaccion.Conexion)
                    If Not data.Modificar_Codigo_Principal(_Cols.Articulo_Id, _Cols.Equivalente_Id) Then
                        Throw New Exception(data.MSG_Error)
                    End If
                End If

            Else
                Throw New Exception(update.MSG_Error)
            End If

            ' Any thrown error rolls back the clear and the update together.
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
    ''' ListKey runs first so that _Cols holds the stored Consecutivo and Principal. The audit row
    ''' and the main-code reset both read those values from _Cols rather than from what the caller
    ''' passed.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            ListKey()

            Dim delete As New TDelete(_Transaccion.Conexion)
            delete.Table = "Articulo_Equivalente"
            delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            delete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            delete.Where(New TField("Equivalente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Equivalente_Id))

            If delete.Execute Then
                ' The audit record is written only after the delete succeeds. Its Consecutivo
                ' comes from the row ListKey loaded.
                Dim Br_Borrar As New TBitTablaBorrar(_Transaccion.Conexion)
                Br_Borrar.Col.Tabla_Nombre = "Articulo_Equivalente"
                Br_Borrar.Col.Consecutivo = _Cols.Consecutivo
                If Not Br_Borrar.Insert Then Throw New Exception(Br_Borrar.MSG_Error)

                If _Cols.Principal Then
                    ' Removing the principal code restores the product's main code to its own
                    ' Articulo_Id.
                    If Not Actualizar_Articulo_Codigo_Principal(_Cols.Articulo_Id) Then
                        Return False
                    End If
                End If

                Return True

            End If

            Save_Msg(Me, delete.MSG_Error, "Remove")
            _MsgError = delete.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a code by Emp_Id and Equivalente_Id, joined to Articulo_Info for the product name.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("B", "Articulo_Nombre"))
            Query.Selected(New TField("A", "Equivalente_Id"))
            Query.Selected(New TField("A", "Equivalente_Principal"))
            ' This constant False column exists only in the first query's result.
            Query.Selected(New TCast(New TValue(False), TypeField.Bit, "Desmarcar"))
            Query.From(New TFrom("Articulo_Equivalente", "A", True))
            Query.From(New TFrom("Articulo_Info", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Equivalente_Id))
            Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                End If

                ' When no equivalence row matches, the code is looked up as a product's own
                ' Articulo_Id. The constant 1 columns load into _Cols as Consecutivo 1,
                ' Equivalente_Id "1" and Principal True.
                Query.Clear()

                Query.Selected(New TValue(1, "Consecutivo"))
                Query.Selected(New TField("A", "Emp_Id"))
                Query.Selected(New TField("A", "Articulo_Id"))
                Query.Selected(New TField("A", "Articulo_Nombre"))
                Query.Selected(New TValue(1, "Equivalente_Id"))
                Query.Selected(New TValue(1, "Equivalente_Principal"))

                Query.From(New TFrom("Articulo_Info", "A", True))

                Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Equivalente_Id))

                If Query.Open Then
                    If Query.RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(Query.Data)
                        Record_Load()
                        Return True

                    End If
                    ' An empty fallback leaves _Eof, _MsgError and _Cols as they were.
                    Return False
                Else
                    Save_Msg(Me, Query.MSG_Error, "ListKey")
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If


            End If

            Save_Msg(Me, Query.MSG_Error, "ListKey")
            _MsgError = Query.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The aliases Principal and Equivalente are the column names Guardar_Equivalentes reads. An
    ''' empty result still returns True, with _Eof set to True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Equivalente_Principal", "Principal"))
            Query.Selected(New TField("A", "Equivalente_Id", "Equivalente"))
            Query.From(New TFrom("Articulo_Equivalente", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            If Query.Open Then
                _Eof = Query.RowCount <= 0

                Clear()
                _Data.Tables.Add(Query.Data)

                _MsgError = ""
                _Cols.Initialize()


                Return True
            End If

            Save_Msg(Me, Query.MSG_Error, "List")
            _MsgError = Query.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when the product has no equivalents, and Nothing when the query fails
    ''' or throws.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegEquivalente)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Filas As New List(Of TRegEquivalente)

            Query.Selected(New TField("A", "Equivalente_Principal", "Principal"))
            Query.Selected(New TField("A", "Equivalente_Id", "Equivalente"))
            Query.From(New TFrom("Articulo_Equivalente", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    Filas = (From A In Query.Data.Rows.Cast(Of Object)()
                                Select New TRegEquivalente With {.Principal = A("Principal"),
                                                                 .Equivalente_Id = A("Equivalente")}).ToList
                End If

            Else

                Filas = Nothing

            End If

            Return Filas
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces all of the product's equivalents with the rows in _Data.Tables(0), which must have
    ''' Equivalente and Principal columns as List produces them. _Cols.Emp_Id and _Cols.Articulo_Id
    ''' must already be set. The steps run in order: delete everything, restore the product's own
    ''' main code, then reinsert each row. After the loop, _Cols holds the last row's values.
    ''' </summary>
    Public Function Guardar_Equivalentes() As Boolean
        Try

            Dim delete As New TDelete(_Transaccion.Conexion)
            delete.Table = "Articulo_Equivalente"
            delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            delete.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If delete.Execute Then

                'Restauro el codigo principal del articulo en Articulo y Articulo_Info
                If Not Actualizar_Articulo_Codigo_Principal(_Cols.Articulo_Id) Then
                    Return False
                End If

                For Each Fila As DataRow In _Data.Tables(0).Rows

                    _Cols.Equivalente_Id = Fila.Item("Equivalente")
                    _Cols.Principal = Fila.Item("Principal")

                    ' Insert also updates the main code through TArticulo when the row is
                    ' principal. The loop stops at the first failure and returns False.
                    If Not Insert() Then Return False

                    If _Cols.Principal Then
                        If Not Actualizar_Articulo_Codigo_Principal(_Cols.Equivalente_Id) Then
                            Return False
                        End If
                    End If


                Next

                Return True

            Else
                Save_Msg(Me, delete.MSG_Error, "Guardar_Equivalentes")
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Modificar_Principal() As Boolean
        Try

            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Articulo_Equivalente"
            update.SetValue("Equivalente_Principal", New TValue(False))
            update.SetValue("Articulo_Fec_Actualizacion", New TField("Getdate()"))
            update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Not update.Execute Then Throw New Exception(update.MSG_Error)
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Actualizar el codigo principal utilizado para la graficacion de un equivalente
    ''' </summary>
    Private Function Actualizar_Articulo_Codigo_Principal(pCodigoPrincipal As String) As Boolean
        Try

            '--> Actualizo en Articulo la informacion del codigo construido
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Articulo"
            update.SetValue("Articulo_Codigo_Principal", New TValue(pCodigoPrincipal))
            update.SetValue("Articulo_Fec_Actualizacion", New TValue(Now()))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Not update.Execute Then
                _MsgError = update.MSG_Error
                Return False
            End If


            ' Clear drops the first statement's table, values and filters so the same builder can
            ' target Articulo_Info.
            update.Clear()

            '--> Actualizo en Articulo_Info la informacion del codigo construido
            update.Table = "Articulo_Info"
            update.SetValue("Articulo_Codigo_Principal", New TValue(pCodigoPrincipal))
            update.SetValue("Articulo_Fec_Actualizacion", New TValue(Now()))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' On failure only _MsgError is set and nothing goes to Save_Msg. Whether the Articulo
            ' update stays depends on the caller's transaction.
            If Not update.Execute Then
                _MsgError = update.MSG_Error
                Return False
            End If


            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads only the first row. A NULL in any column makes CType throw InvalidCastException, which
    ''' ListKey turns into False.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Consecutivo = CType(Fila("Consecutivo"), Long)
        _Cols.Emp_Id = CType(Fila("Emp_Id"), Integer)
        _Cols.Articulo_Id = CType(Fila("Articulo_Id"), String)
        _Cols.Articulo_Nombre = CType(Fila("Articulo_Nombre"), String)
        _Cols.Equivalente_Id = CType(Fila("Equivalente_Id"), String)
        _Cols.Principal = CType(Fila("Equivalente_Principal"), Boolean)
        Fila = Nothing
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
