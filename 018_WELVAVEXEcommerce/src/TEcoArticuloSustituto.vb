' Manages substitute sets, which are named groups stored in Eco_Articulo_Sustituto per company,
' and their article links in Eco_Articulo_Sustituto_detalle. The current record lives in Col:
' callers fill its keys before Insert, Modify, Remove or ListKey, and ListKey writes the loaded
' row back into it through Record_Load. Insert and Remove open the inherited transaction and
' handle the detail rows through TEcoArticuloSustutitoDetalle on that transaction's connection.
' The list methods build new TRegEcoArticuloSustituto lists and leave Col alone, except that they
' read its keys. On failure, methods log through Save_Msg, keep the text in _MsgError and return
' False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Public Class TEcoArticuloSustituto
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method here. Its Emp_Id, Sustituto_Id and Articulo_Id values
    ''' drive the SQL filters, and ListKey overwrites it.
    ''' </summary>
    Private _Cols As New TRegEcoArticuloSustituto

#Region "Constructor"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region "Propiedades"
    Public Property Col As TRegEcoArticuloSustituto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoArticuloSustituto)
            _Cols = value
        End Set
    End Property
#End Region


#Region "Metodos"
    ''' <summary>
    ''' Opens a transaction, numbers the new set, and inserts the header row. If Col.Articulo_Id is
    ''' not empty, it also adds one detail row linking that article to the new set. Emp_Id must be
    ''' set before the call, because the new number is computed per company.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Ins As New TInsert(_Transaccion.Conexion)

            ' The number is taken inside the open transaction and stored back into Col. That way
            ' the header, the detail row and the caller all see the same Sustituto_Id.
            _Cols.Sustituto_Id = GetNext_Identity()

            Ins.Table = "Eco_Articulo_Sustituto"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            Ins.Into("Sustituto_Nombre", New TValue(_Cols.Nombre))
            Ins.Into("Sustituto_Estado", New TValue(_Cols.Estado))
            Ins.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The update timestamp comes from the application machine's clock, not from the
            ' database.
            Ins.Into("Sustituto_Fec_Actualizacion", New TValue(Now))
            If Ins.Execute() Then

                ' When Articulo_Id is empty, the set is created with no linked article.
                If _Cols.Articulo_Id <> "" Then
                    Dim D As New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
                    D.Col.Articulo_Id = _Cols.Articulo_Id
                    D.Col.Sustituto_Id = _Cols.Sustituto_Id
                    D.Col.Emp_Id = _Cols.Emp_Id
                    D.Insert()
                End If
            Else
                ' Turning the failed insert into an exception sends control to the Catch block,
                ' which logs the error and rolls back.
                Throw New Exception(Ins.MSG_Error)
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
    ''' Rewrites the name, state, user and timestamp of the set identified by Emp_Id and
    ''' Sustituto_Id. The key columns are never changed. Unlike Insert and Remove, it does not open
    ''' a transaction.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Eco_Articulo_Sustituto"
            Upd.SetValue("Sustituto_Nombre", New TValue(_Cols.Nombre))
            Upd.SetValue("Sustituto_Estado", New TValue(_Cols.Estado))
            Upd.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Upd.SetValue("Sustituto_Fec_Actualizacion", New TValue(Now))
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            If Upd.Execute() Then
                Return True
            Else
                Save_Msg(Me, Upd.MSG_Error, "Modify")
                _MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the set's detail rows first and then the header, inside one transaction. In this
    ''' order, no detail row is left pointing at a set that no longer exists.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim D As New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
            D.Col.Emp_Id = _Cols.Emp_Id
            D.Col.Sustituto_Id = _Cols.Sustituto_Id
            D.Remove()

            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Eco_Articulo_Sustituto"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            ' Only the failure branch does anything. Its exception also rolls back the detail
            ' deletion already made above.
            If Del.Execute() Then
            Else
                Throw New Exception(Del.MSG_Error)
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
    ''' Loads the single set matching Col's Emp_Id and Sustituto_Id. When a row is found, previous
    ''' data is cleared, the result table is added to _Data, Record_Load copies it into Col, and
    ''' _Eof becomes False. When nothing matches, _Eof becomes True, the message "No hay datos" is
    ''' set and Col is reinitialised, so the keys the caller set are lost. A failed query leaves Col
    ''' unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Sustituto_Id"))
            Qry.Selected(New TField("A", "Sustituto_Nombre"))
            Qry.Selected(New TField("A", "Sustituto_Estado"))
            Qry.From(New TFrom("Eco_Articulo_Sustituto", "A", True))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            If Qry.Open() Then
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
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
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the sets of Param.Empresa, ordered by name. TipoFiltro Nombre adds a similarity match
    ''' on the name, and TipoFiltro Id adds an exact match on the number. Any other filter type
    ''' returns every set of the company. The result is Nothing both when nothing matches and when
    ''' the query fails.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoArticuloSustituto)
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Dim Tb As New List(Of TRegEcoArticuloSustituto)
            Qry.Selected(New TField("A", "Sustituto_Id", "Id"))
            Qry.Selected(New TField("A", "Sustituto_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Sustituto_Estado", "Estado"))
            Qry.From(New TFrom("Eco_Articulo_Sustituto", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Select Case Param.TipoFiltro
                Case TParam.Nombre
                    Qry.Where(New TField("A", "Sustituto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case TParam.Id
                    ' The number to match is read from Param.Nombre.
                    Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))

            End Select
            Qry.OrdenBy(New TField("A", "Sustituto_Nombre"), TipoOrden.Ascendente)

            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    For Each D As DataRow In Qry.Data.Rows
                        Dim R As New TRegEcoArticuloSustituto
                        ' Values are read through the aliases Id, Nombre and Estado given in the
                        ' Selected calls above.
                        R.Sustituto_Id = D("Id")
                        R.Nombre = D("Nombre")
                        R.Estado = D("Estado")
                        Tb.Add(R)
                    Next
                Else
                    Tb = Nothing
                End If
            Else
                Tb = Nothing
            End If

            Return Tb
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every set of company pEmp_Id, with no ordering applied. Unlike ListFiltro, it returns
    ''' an empty list when nothing matches or the query fails; it returns Nothing only when an
    ''' exception is raised.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticuloSustituto)
        Try
            Dim Tb As New List(Of TRegEcoArticuloSustituto)
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Sustituto_Id", "Id"))
            Qry.Selected(New TField("A", "Sustituto_Nombre", "Nombre"))
            Qry.Selected(New TField("A", "Sustituto_Estado", "Estado"))
            Qry.From(New TFrom("Eco_Articulo_Sustituto", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If Qry.Open() Then
                For Each D As DataRow In Qry.Data.Rows
                    Dim R As New TRegEcoArticuloSustituto
                    R.Sustituto_Id = D("Id")
                    R.Nombre = D("Nombre")
                    R.Estado = D("Estado")
                    Tb.Add(R)
                Next
            Else
                Tb = Tb
            End If
            Return Tb
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works in two steps. First it collects every set that Col.Articulo_Id belongs to, without
    ''' filtering by company. Then it joins header, detail, article and category to list the other
    ''' articles in those sets, limited to Col.Emp_Id and to active sets. It returns Nothing if the
    ''' article belongs to no set or the first query fails.
    ''' </summary>
    Public Function Consultar_Sustitutos_Por_Articulo(ByVal pSuc_Id As Integer) As List(Of TRegEcoArticuloSustituto)
        Try
            Dim Qry_Sustituto As New TQuery(_Transaccion.Conexion)
            Qry_Sustituto.Selected(New TField("Sustituto_Id"))
            Qry_Sustituto.From(New TFrom("Eco_Articulo_Sustituto_detalle", True))
            Qry_Sustituto.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            Dim Sustitutos As String = ""
            If Qry_Sustituto.Open Then
                If Qry_Sustituto.RowCount > 0 Then
                    For Each D As DataRow In Qry_Sustituto.Data.Rows
                        ' A comma goes only between values. For example, sets 3 and 7 produce
                        ' "3,7", which feeds the En filter below.
                        If Sustitutos <> "" Then Sustitutos = Sustitutos & ","
                        Sustitutos = Sustitutos & D("Sustituto_Id")
                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If


            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Sustituto_Id"))
            Qry.Selected(New TField("A", "Sustituto_Nombre"))
            Qry.Selected(New TField("B", "Articulo_Id"))
            Qry.Selected(New TField("C", "Articulo_Nombre"))
            Qry.Selected(New TField("C", "Articulo_Precio1"))
            Qry.Selected(New TField("D", "Categoria_Id"))
            Qry.Selected(New TField("D", "Categoria_Nombre"))
            Qry.From(New TFrom("Eco_Articulo_Sustituto", "A", True))
            Qry.From(New TFrom("Eco_Articulo_Sustituto_detalle", "B", True))
            Qry.From(New TFrom("Eco_Articulo", "C", True))
            Qry.From(New TFrom("Eco_Categoria_Articulo", "D", True))

            ' The four tables are joined through these field-to-field conditions rather than
            ' explicit join clauses.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Sustituto_Id"))
            Qry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            Qry.Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D", "Categoria_Id"))
            ' Excludes the source article, so it is never offered as its own substitute.
            Qry.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Articulo_Id))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.En, New TConjunto(Sustitutos))
            ' Keeps only sets whose state is "SI".
            Qry.Where(New TField("A", "Sustituto_Estado"), OperadoresFiltros.Igual, New TValue("SI"))

            Dim Tb As New List(Of TRegEcoArticuloSustituto)
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    For Each D As DataRow In Qry.Data.Rows
                        Dim R As New TRegEcoArticuloSustituto
                        R.Sustituto_Id = D("Sustituto_Id")
                        R.Nombre = D("Sustituto_Nombre")
                        R.Articulo_Id = D("Articulo_Id")
                        R.Articulo_Nombre = D("Articulo_Nombre")
                        R.Articulo_Precio = D("Articulo_Precio1")
                        R.Categoria_Id = D("Categoria_Id")
                        R.Categoria_Nombre = D("Categoria_Nombre")
                        Tb.Add(R)
                    Next
                Else
                    ' No matching rows gives Nothing, while a failed second query returns the
                    ' empty list.
                    Tb = Nothing
                End If
            Else
                Tb = Tb
            End If

            Return Tb
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' Resets Col and fills it from the first row of the first table in _Data. ListKey calls it
    ''' only after checking that at least one row exists. The last assignment turns a null name into
    ''' an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Estado = .Item("Sustituto_Estado")
            _Cols.Nombre = .Item("Sustituto_Nombre")
            _Cols.Sustituto_Id = .Item("Sustituto_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Sustituto_Nombre")), .Item("Sustituto_Nombre"), "")
        End With
    End Sub

    ''' <summary>
    ''' Returns the company's highest Sustituto_Id plus one. For example, a maximum of 4 gives 5,
    ''' and a company with no sets gets a null maximum and therefore 1. Numbers are per company, so
    ''' two companies can both hold set 1. A failed query throws, which inside Insert leads to a
    ''' rollback.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TMax(New TField("A", "Sustituto_Id"), "Maximo"))
        Qry.From(New TFrom("Eco_Articulo_Sustituto", "A", True))
        Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Qry.Open Then
            If Not IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
                Return Qry.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(Qry.MSG_Error)
        End If
    End Function
#End Region

End Class
