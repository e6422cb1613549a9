' Manages the Articulo_Sustituto table, one record per substitute group within a company, on top
' of the TManagerTable base and its shared transaction. Every method works through the _Cols
' record buffer: Insert, Modify and Remove read the key and values from it, ListKey fills it from
' the database, and List clears it. Insert obtains a new per-company id from GetNext_Identity.
' Insertar_Sustitutos wraps Insert and an optional detail insert in one transaction, so the header
' and its first detail row are saved or rolled back together. Failures are logged with Save_Msg
' and kept in _MsgError; they are not thrown to callers, except that Lista returns Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TArticuloSustituto
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Record buffer shared by all methods. Callers set Emp_Id and Sustituto_Id here before calling
    ''' Modify, Remove or ListKey. After Insert it holds the generated id.
    ''' </summary>
    Private _Cols As TRegArticuloSustituto = New TRegArticuloSustituto
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Property Col() As TRegArticuloSustituto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloSustituto)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)
            Sql.Table = "Articulo_Sustituto"

            ' The id is assigned before the row is built, and GetNext_Identity filters by
            ' _Cols.Emp_Id, so Emp_Id must already be set. Every new row starts active, with
            ' Sustituto_Estado set to "SI".
            _Cols.Sustituto_Id = Me.GetNext_Identity
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            Sql.Into("Sustituto_Nombre", New TValue(_Cols.Sustituto_Nombre))
            Sql.Into("Sustituto_Estado", New TValue("SI"))
            Sql.Into("Usuario_Id", New TValue(_Cols.Usuario_id))
            Sql.Into("Sustituto_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then
                Return True
            Else
                ' A failure is logged and copied to _MsgError, and the method returns False rather
                ' than throwing. Insertar_Sustitutos relies on this to decide whether to roll
                ' back.
                Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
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
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Articulo_Sustituto"


            ' Only the name, the user and the timestamp change; the key columns and
            ' Sustituto_Estado are left as they are.
            Sql.SetValue("Sustituto_Nombre", New TValue(_Cols.Sustituto_Nombre))
            Sql.SetValue("Usuario_Id", New TValue(_Cols.Usuario_id))
            Sql.SetValue("Sustituto_Fec_Actualizacion", New TValue(Now))

            ' Both key columns are needed because ids are numbered separately per company, so
            ' Sustituto_Id alone can match rows of several companies.
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Sustituto_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Sustituto_Id))

            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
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
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Articulo_Sustituto"


            ' Removal only sets the status to "NO" and the row stays. List still returns it, while
            ' Lista with Param.Activo leaves it out.
            Sql.SetValue("Sustituto_Estado", New TValue("NO"))




            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Sustituto_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Sustituto_Id))
            If Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Sustituto_Id"))
            sql.Selected(New TField("A", "Sustituto_Nombre"))
            sql.Selected(New TField("A", "Sustituto_Estado"))
            sql.Selected(New TField("A", "Usuario_Id"))

            sql.From(New TFrom("Articulo_Sustituto", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Sustituto_Id))


            If sql.Open Then
                ' A found row replaces any earlier result set, and Record_Load copies it into
                ' _Cols. A missing row resets _Cols and returns False with "No hay datos". A query
                ' error returns False but leaves _Cols unchanged.
                If sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(sql.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            ' The aliases Id, Nombre and Activa become the column names of the result table that
            ' callers read.
            sql.Selected(New TField("A", "Sustituto_Id", "Id"))
            sql.Selected(New TField("A", "Sustituto_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Sustituto_Estado", "Activa"))

            sql.From(New TFrom("Articulo_Sustituto", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            ' Any TipoFiltro other than Nombre or Id adds no extra condition, so every substitute
            ' of the company is listed.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                sql.Where(New TField("A", "Sustituto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                sql.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))
            End If

            sql.OrdenBy(New TField("A", "Sustituto_Nombre"), TipoOrden.Ascendente)
            If sql.Open Then
                ' Unlike ListKey, zero rows still returns True; callers must check Eof to see
                ' whether anything matched. _Cols is reset afterwards, so it no longer describes
                ' any record.
                Me._Eof = sql.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(sql.Data)

                Me._MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloSustituto)
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim L As New List(Of TRegArticuloSustituto)
            sql.Selected(New TField("A", "Sustituto_Id", "Id"))
            sql.Selected(New TField("A", "Sustituto_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Sustituto_Estado", "Activa"))

            sql.From(New TFrom("Articulo_Sustituto", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                sql.Where(New TField("A", "Sustituto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                sql.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Id))
            End If
            ' Only Lista can restrict the result to active rows; List has no status filter.
            If Param.Activo Then
                sql.Where(New TField("A", "Sustituto_Estado"), OperadoresFiltros.IGUAL, New TValue("SI"))
            End If

            sql.OrdenBy(New TField("A", "Sustituto_Nombre"), TipoOrden.Ascendente)
            If sql.Open Then
                ' Each row becomes a new record object holding only the id, the name and the
                ' status; Emp_Id and Usuario_id are not set. No matching rows gives an empty list,
                ' while a query error or exception gives Nothing.
                L = (From A In sql.Data.Rows Select New TRegArticuloSustituto With {.Sustituto_Id = A("Id"), .Sustituto_Nombre = A("Nombre"), .Sustituto_Estado = A("Activa")}).ToList
            Else
                Throw New Exception(sql.MSG_Error)
            End If
            Return L
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    Public Function Insertar_Sustitutos(ByVal pDetalle As TRegArticuloSustitutoDetalle) As Boolean
        Try
            ' The header insert must run first because it produces the Sustituto_Id that the
            ' detail row needs. Both inserts share the one transaction, so any failure rolls back
            ' both.
            _Transaccion.BeginTransaction()
            If Not Me.Insert Then
                Throw New Exception(_MsgError)
            End If
            ' The detail row is optional: with no Articulo_Id, only the header is saved.
            If pDetalle.Articulo_Id IsNot Nothing Then
                Dim D As New TArticuloSustitutoDetalle(_Transaccion.Conexion)
                D.Col = pDetalle
                ' The detail receives the id that Insert has just generated.
                D.Col.Sustituto_Id = Me._Cols.Sustituto_Id
                If Not D.Insert Then
                    Throw New Exception(_MsgError)
                End If
            End If


            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the first table is read, so at least one row must be loaded. ListKey
    ''' calls this only after RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim D As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = D("Emp_Id")
        _Cols.Sustituto_Id = D("Sustituto_Id")
        _Cols.Sustituto_Nombre = D("Sustituto_Nombre")
        _Cols.Sustituto_Estado = D("Sustituto_Estado")
        _Cols.Usuario_id = D("Usuario_Id")
        D = Nothing

    End Sub

    ''' <summary>
    ''' The next id is the company's highest Sustituto_Id plus one. For example, existing ids 1, 2
    ''' and 5 give 6. With no rows, MAX returns DBNull, so the first id is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As New TQuery(_Transaccion.Conexion)
        sql.Selected(New TMax(New TField("A", "Sustituto_Id"), "Maximo"))
        sql.From(New TFrom("Articulo_Sustituto", "A", True))
        sql.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))

        If sql.Open() Then
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' A failed query throws here, and Insert catches it and reports it through _MsgError.
        Throw New Exception(sql.MSG_Error)
    End Function


End Class
