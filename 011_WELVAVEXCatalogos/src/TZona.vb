''' <summary>
''' Maps the Zona table onto the TManagerTable data-access base. The Col record holds the current
''' row's values. Insert, Modify and Remove read that record, ListKey fills it, and all of them use
''' query builders bound to the inherited transaction's connection. Insert numbers the new row
''' itself as the highest Zona_Id for the record's Emp_Id plus one, so Emp_Id must be set first.
''' List loads a filtered table into the inherited data set and resets Col, while Lista returns the
''' same rows as a list of records. Failures are logged through Save_Msg and reported as a False,
''' Nothing or "ERROR:" result, with the text kept in _MsgError except by Color_Nombre.
''' </summary>
Public Class TZona
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' _Cols is the one in-memory record behind Col: the write methods take their column values and
    ''' key from it, ListKey and Record_Load fill it, and List resets it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegZona
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record through Col replaces the object that the next Insert, Modify, Remove
    ''' or ListKey reads its values and key from.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegZona
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegZona)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Tbl As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Tbl.Table = "Zona"
            ' The key is computed before the row is written and stored back into _Cols, so after a
            ' successful Insert Col.Zona_Id holds the new key. For example, with existing ids 1, 2
            ' and 5 for the company the new row gets 6. GetNext_Identity throws if its query
            ' fails, and the Catch below turns that into a False result.
            _Cols.Zona_Id = Me.GetNext_Identity()
            Tbl.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Tbl.Into("Zona_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Zona_Id))
            Tbl.Into("Zona_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Tbl.Into("Zona_descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            ' The update timestamp comes from the application's clock through Now(), not from the
            ' database.
            Tbl.Into("Zona_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))
            If Tbl.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Insert")
            _MsgError = Tbl.MSG_Error
            Return False
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Tbl As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Tbl.Table = "Zona"
            ' Only the name, description and timestamp are changed. Emp_Id and Zona_Id serve
            ' purely as the key in the filters below, so to move a zone to another id you need a
            ' Remove and an Insert.
            Tbl.SetValue("Zona_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Tbl.SetValue("Zona_descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Descripcion))
            Tbl.SetValue("Zona_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))
            Tbl.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Tbl.Where(New WELVAVEX.AccesoDatos.TField("Zona_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Zona_Id))
            If Tbl.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Modify")
            _MsgError = Tbl.MSG_Error
            Return False
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Tbl As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Tbl.Table = "Zona"
            ' Both key columns are filtered so the delete targets one zone of one company.
            ' Dropping the Zona_Id filter would delete every zone of that company.
            Tbl.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Tbl.Where(New WELVAVEX.AccesoDatos.TField("Zona_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Zona_Id))
            If Tbl.Execute Then Return True
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tbl.MSG_Error, "Remove")
            _MsgError = Tbl.MSG_Error
            Return False
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_descripcion"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A"))

            ' Col.Emp_Id and Col.Zona_Id must both be set before ListKey is called, since they are
            ' the only filter values.
            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Zona_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(_Cols.Zona_Id))

            If Query.Open Then
                ' An empty result returns False with _Eof set to True, Col reset and _MsgError set
                ' to "No hay datos". A failed query also returns False but leaves _Eof untouched,
                ' so only _MsgError tells the two cases apart.
                If Query.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads _Data.Tables(0).Rows(0), so the table has to be added
                    ' before it runs.
                    _Data.Tables.Add(Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' The aliases Id, Nombre and Descripción become the column names of the result table.
            ' Lista reads rows back by exactly these names.
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id", "Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre", "Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_descripcion", "Descripción"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A"))

            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            ' Emp_Id is filtered in every case. Descripcion adds a set-membership test on the name
            ' built from Param.Nombre, and ClaveInt adds an exact match on Param.Id. Any other
            ' TipoFiltro lists every zone of the company, ordered by name.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Descripcion Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"),
                    WELVAVEX.AccesoDatos.OperadoresFiltros.En,
                    New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.ClaveInt Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"),
                    WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                    New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))

            If Query.Open Then
                ' Unlike ListKey, an empty result still returns True, and only _Eof reports that
                ' no rows came back. Col is reset rather than loaded, so after List it holds no
                ' current row.
                _Eof = (Query.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista builds the same query as List but maps the rows into new TRegZona objects instead of
    ''' keeping them in _Data, and it leaves Emp_Id unset in those records. It returns an empty list
    ''' when nothing matches but Nothing on any failure, so callers must check for Nothing
    ''' separately.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegZona)
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Dim _Lista As New List(Of WELVAVEX.AccesoTablas.TRegZona)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id", "Id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre", "Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Zona_descripcion", "Descripción"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A"))

            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Descripcion Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"),
                    WELVAVEX.AccesoDatos.OperadoresFiltros.En,
                    New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.ClaveInt Then
                Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"),
                    WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                    New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            Query.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Zona_Nombre"))

            If Query.Open Then
                ' A DBNull name or description becomes an empty string, while Id is copied with no
                ' DBNull check.
                _Lista = (From Item In Query.Data.Rows
                          Select New WELVAVEX.AccesoTablas.TRegZona With {.Descripcion = IIf(Not IsDBNull(Item("Descripción")), Item("Descripción"), ""),
                                                             .Zona_Id = Item("Id"),
                                                             .Nombre = IIf(Not IsDBNull(Item("Nombre")), Item("Nombre"), "")}).ToList
            Else
                ' The failed open is raised as an exception so the Catch below logs it once and
                ' returns Nothing.
                Throw New System.Exception(Query.MSG_Error)
            End If
            Return _Lista
        Catch ex As System.Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Color_Nombre looks up a name in Exp_Color by company and color id. It does not log errors or
    ''' set _MsgError; it returns them as text instead. For example, a missing color yields
    ''' "ERROR:El color no fue encontrado", so callers must test for the "ERROR:" prefix.
    ''' </summary>
    Public Function Color_Nombre(ByVal pEmp_Id As Integer, ByVal pColor_Id As Integer) As String
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("Color_Nombre"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Exp_Color"))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Color_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pColor_Id))

            If Not Query.Open Then Throw New System.Exception(Query.MSG_Error)
            If Query.RowCount = 0 Then Throw New System.Exception("El color no fue encontrado")
            Return Query.Data.Rows(0)("Color_Nombre")
        Catch ex As System.Exception
            Return "ERROR:" & ex.Message
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' The record is reset before copying so that no value from a previous row survives. The
        ' caller must guarantee that row 0 exists, as ListKey does by checking RowCount first.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Zona_Id = .Item("Zona_Id")
            ' DBNull name and description become empty strings, but Emp_Id and Zona_Id are
            ' assigned directly.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Zona_Nombre")), .Item("Zona_Nombre"), "")
            _Cols.Descripcion = IIf(Not IsDBNull(.Item("Zona_descripcion")), .Item("Zona_descripcion"), "")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ' MAX over a company with no zones returns one row holding DBNull, which the check below
        ' turns into 1 as the first id.
        Query.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Zona_Id"), "Maximo"))
        Query.From(New WELVAVEX.AccesoDatos.TFrom("Zona", "A"))
        Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"),
                   WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                   New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the other methods this one throws instead of returning a flag, and Insert's
            ' Catch absorbs the exception into its False result.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

End Class
