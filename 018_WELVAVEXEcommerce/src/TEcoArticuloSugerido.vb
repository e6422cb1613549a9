' Manages the rows of the Eco_Articulo_Sugerido table, each of which links an Articulo_Id to a
' Sustituto_Id within one company (Emp_Id), and maps them to the record held in Col. Insert,
' Modify, Remove, RemoveOne, ListKey and Consultar_Sugeridos_Por_Articulo take their key values
' from that record. RemoveByArticulo, Lista, ListaAll and Sugerido_InsertaLDCOM take the company
' and article as parameters instead. Every command runs on the connection of the inherited
' _Transaccion, so one must be attached before any call. Most failures are logged through Save_Msg
' and copied into _MsgError, and the method returns False or Nothing; GetNext_Identity throws
' instead.
Imports WELVAVEX.AccesoDatos

Public Class TEcoArticuloSugerido
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Public Sub New(ByVal pConexion As Acceso_Generico)
        ' Hands the connection to the inherited manager, which also holds the _Transaccion, _Data,
        ' _Eof and _MsgError members that the methods below use.
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The current record. Its key fields are the inputs to the key-based commands, and ListKey and
    ''' Record_Load overwrite it. The setter replaces the object itself, so the caller and this
    ''' manager then share one instance.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
    Public Property Col() As WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes a single link row from _Cols. Articulo_Fec_Actualizacion is always stamped with the
    ''' local clock (Now) rather than taken from the record.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Comm As New TInsert(_Transaccion.Conexion)
            Comm.Table = "Eco_Articulo_Sugerido"
            Comm.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Comm.Into("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            Comm.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Comm.Into("Articulo_Fec_Actualizacion", New TValue(Now))

            If Comm.Execute() Then
                Return True
            Else
                ' On a failed Execute, the builder's error is logged with the method name as its
                ' source and kept in _MsgError for the caller to read.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Insert")
                _MsgError = Comm.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Unexpected exceptions take the same route, but they are logged under the exception's
            ' own Source.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The SET list and the WHERE filters use the same three key values, so the matched row is
    ''' rewritten with its own keys. The only column whose value actually changes is
    ''' Articulo_Fec_Actualizacion.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Comm As New TUpdate(_Transaccion.Conexion)
            Comm.Table = "Eco_Articulo_Sugerido"
            Comm.SetValue("Sustituto_Id", New TValue(_Cols.Sustituto_Id))
            Comm.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Comm.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            Comm.SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
            ' Together the three equality filters pin down a single company, substitute and
            ' article triple.
            Comm.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comm.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Comm.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Modify")
                _MsgError = Comm.MSG_Error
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

            ' Deletes only the row whose company, substitute and article all match _Cols.
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "Eco_Articulo_Sugerido"
            Comm.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comm.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Comm.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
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

            ' Loads the row for the key triple in _Cols, plus a name taken from Eco_Articulo.
            Dim Com As New TQuery(_Transaccion.Conexion)
            Com.Selected(New TField("A", "Emp_Id"))
            Com.Selected(New TField("A", "Sustituto_Id"))
            Com.Selected(New TField("A", "Articulo_Id"))
            Com.Selected(New TField("B", "Articulo_Nombre"))
            Com.From(New TFrom("Eco_Articulo_Sugerido", "A", True))
            Com.From(New TFrom("Eco_Articulo", "B", True))
            Com.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Com.Where(New TField("A", "Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Com.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' B is joined on the substitute id, not on Articulo_Id, so Articulo_Nombre here is the
            ' substitute's name.
            Com.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))
            Com.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            ' Record_Load reads Tables(0).Rows(0). For that reason it is only reached after
            ' RowCount has been checked, and after the fresh result has been added to _Data.
            If Com.Open() Then
                If Com.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Com.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' With no rows, _Eof is set and _Cols is reinitialised, so the key values the
                    ' caller set are lost and must be assigned again before a retry.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Com.MSG_Error, "ListKey")
                _MsgError = Com.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function RemoveByArticulo(pEmp_Id As Integer, pArticulo_Id As String) As Boolean
        Try

            ' Filters only on company and article, so every substitute of that article is deleted
            ' in one statement.
            Dim Comm As New TDelete(_Transaccion.Conexion)
            Comm.Table = "Eco_Articulo_Sugerido"
            Comm.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Comm.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function RemoveOne() As Boolean
        Try

            ' Builds the same three-key delete as Remove, using the values in _Cols.
            Dim Comm As New TDelete(Me._Transaccion.Conexion)
            Comm.Table = "Eco_Articulo_Sugerido"
            Comm.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Comm.Where(New TField("Sustituto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Sustituto_Id))
            Comm.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Comm.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Comm.MSG_Error, "Remove")
                _MsgError = Comm.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista(pEmp_Id As Integer, pArticuloId As String) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)
        Try


            Dim Com As New TQuery(_Transaccion.Conexion)

            ' The function name serves as the result variable. It gets an empty list before the
            ' query, so a query that returns no rows yields an empty list, while a failed Open
            ' yields Nothing.
            Lista = New List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)

            Com.Selected(New TField("A", "Emp_Id"))
            ' The aliases Sustituto, Articulo and Nombre are the names the loop below reads from
            ' each DataRow; renaming one side breaks the other.
            Com.Selected(New TField("A", "Sustituto_Id", "Sustituto"))
            Com.Selected(New TField("A", "Articulo_Id", "Articulo"))
            Com.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Com.From(New TFrom("Eco_Articulo_Sugerido", "A", True))
            Com.From(New TFrom("Eco_Articulo", "B", True))

            Com.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Com.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
            ' As in ListKey, the name comes from the substitute's Eco_Articulo row.
            Com.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))
            Com.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            If Com.Open Then
                For Each row As DataRow In Com.Data.Rows
                    Dim reg As New WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
                    reg.Sustituto_Id = row("Sustituto")
                    reg.Articulo_Id = row("Articulo")
                    reg.Articulo_Nombre = row("Nombre")
                    Lista.Add(reg)
                Next
            Else
                Lista = Nothing
            End If

            Return Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Consultar_Sugeridos_Por_Articulo(pSuc_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)
        Try

            ' D is an inner join, so a substitute with no row in Eco_Articulo_Imagenes is left out
            ' of the result entirely.
            Dim TJImg As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "D", True)
            TJImg.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            TJImg.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))


            Dim sel As New TQuery(Me._Transaccion.Conexion)

            ' The aliases are A for the source article, B for the link, F for the substitute
            ' article, E for its per-branch price row and C for its category.
            sel.Selected(New TField("B", "Sustituto_Id"))
            sel.Selected(New TField("F", "Articulo_Nombre"))
            sel.Selected(New TField("F", "Articulo_Precio_Maximo"))
            sel.Selected(New TField("E", "AxS_Precio1"))
            sel.Selected(New TField("D", "Imagen_Path"))
            sel.Selected(New TField("C", "Categoria_Id"))
            ' The second argument carries more than a column name. It appends a row_number window
            ' that numbers each substitute's image rows with the highest Imagen_Principal first,
            ' and exposes that number as id.
            sel.Selected(New TField("C", "Categoria_Nombre, row_number() over (partition by F.Articulo_id order by Imagen_Principal desc) id"))

            sel.From(New TFrom("Eco_Articulo", "A", True))
            sel.From(New TFrom("Eco_Articulo_Sugerido", "B", True))

            sel.From(New TFrom("Eco_Articulo_x_Sucursal", "E", True))
            sel.From(New TFrom("Eco_Categoria_Articulo", "C", True))
            sel.From(New TFrom("Eco_Articulo", "F", True))
            sel.From(TJImg)

            sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            sel.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            sel.Where(New TField("B", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))
            sel.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            sel.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            sel.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            sel.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))


            ' The source article comes from _Cols (Emp_Id and Articulo_Id), and prices come only
            ' from branch pSuc_Id. The Articulo_Estado "A" test applies to the substitute F, not
            ' to the source article.
            sel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sel.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            sel.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            sel.Where(New TField("F", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))


            ' The visibility alternatives "CB" and "B" are tested on the source article A, not on
            ' the substitute.
            sel.WhereOR(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("CB"))
            sel.WhereOR(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.Igual, New TValue("B"))

            ' Wraps the first query as derived table tmp and keeps only rows where id is 1. For
            ' example, a substitute with three images, where one has Imagen_Principal 1 and two
            ' have 0, gets ids 1, 2 and 3, and only the principal image's row survives.
            Dim sel2 As New TQuery(Me._Transaccion.Conexion)
            With sel2
                .Selected(New TField("tmp", "Sustituto_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .From(New TFrom(sel, "tmp"))
                ' The unqualified id refers to the row_number alias produced inside tmp.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))

            End With

            Dim Lista As New List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)
            ' The outcomes are: rows found fills the list, zero rows returns Nothing, and a failed
            ' Open returns the empty list created above.
            If sel2.Open Then
                If sel2.RowCount > 0 Then
                    For Each row As DataRow In sel2.Data.Rows
                        Dim reg As New WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
                        reg.Sustituto_Id = row("Sustituto_Id")
                        ' Articulo_Id is filled with the substitute id as well, so each entry
                        ' describes the substitute article itself.
                        reg.Articulo_Id = row("Sustituto_Id")
                        reg.Articulo_Nombre = row("Articulo_Nombre")
                        reg.Precio = row("AxS_Precio1")
                        reg.Categoria_Id = row("Categoria_Id")
                        reg.Categoria_Nombre = row("Categoria_Nombre")
                        ' Only Imagen_Path is mapped from DBNull, to an empty string. A DBNull in
                        ' another column that cannot be converted raises an exception, and the
                        ' method then returns Nothing.
                        reg.Imagen = IIf(IsDBNull(row("Imagen_Path")), "", row("Imagen_Path"))
                        reg.PrecioMaximo = row("Articulo_Precio_Maximo")
                        Lista.Add(reg)
                    Next
                Else
                    Lista = Nothing
                End If
            Else
                Lista = Lista
            End If
            Return Lista

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function Sugerido_InsertaLDCOM(pEmp_Id As Integer, pListaSugerido As List(Of WELVAVEX.AccesoTablas.TRegArticuloSugerido)) As Boolean
        Try
            ' Declared but never used by the loop below.
            Dim upd As New TUpdate(_Transaccion.Conexion)

            ' Each item becomes its own insert, and only Articulo_Id and Sustituto_Id are read
            ' from it. An empty list returns True with nothing written. A Nothing list makes For
            ' Each throw, which the Catch turns into False.
            For Each sustituto In pListaSugerido
                Dim Com As New TInsert(_Transaccion.Conexion)
                Com.Table = "Eco_Articulo_Sugerido"
                Com.Into("Emp_Id", New TValue(pEmp_Id))
                Com.Into("Articulo_Id", New TValue(sustituto.Articulo_Id))
                Com.Into("Sustituto_Id", New TValue(sustituto.Sustituto_Id))
                ' Stops at the first failing insert. Rows already inserted in this call are not
                ' undone here; that is left to whoever owns the transaction. Unlike Insert, no
                ' Articulo_Fec_Actualizacion is written.
                If Not Com.Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Com.MSG_Error, "Insert")
                    _MsgError = Com.MSG_Error
                    Return False
                End If

            Next
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ListaAll(pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)
        Try


            ' Same query and mapping as Lista, but without the article filter, so it returns every
            ' link of the company together with its substitute's name.
            Dim Com As New TQuery(_Transaccion.Conexion)

            Dim Lista As New List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido)

            Com.Selected(New TField("A", "Emp_Id"))
            Com.Selected(New TField("A", "Sustituto_Id", "Sustituto"))
            Com.Selected(New TField("A", "Articulo_Id", "Articulo"))
            Com.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Com.From(New TFrom("Eco_Articulo_Sugerido", "A", True))
            Com.From(New TFrom("Eco_Articulo", "B", True))

            Com.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Com.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Sustituto_Id"))
            Com.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))

            If Com.Open Then
                For Each row As DataRow In Com.Data.Rows
                    Dim reg As New WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
                    reg.Sustituto_Id = row("Sustituto")
                    reg.Articulo_Id = row("Articulo")
                    reg.Articulo_Nombre = row("Nombre")
                    Lista.Add(reg)
                Next
            Else
                ' A failed Open gives Nothing, whereas a company without links gives an empty
                ' list.
                Lista = Nothing
            End If

            Return Lista
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so any field that is not read from the row below is reset rather
        ' than left over from the previous record.
        _Cols.Initialize()
        With _Data.Tables(0)
            With .Rows(0)
                ' These column names match ListKey's unaliased select list, which is this method's
                ' only caller shown here.
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.Sustituto_Id = .Item("Sustituto_Id")
                _Cols.Articulo_Id = .Item("Articulo_Id")
                _Cols.Articulo_Nombre = .Item("Articulo_Nombre")
            End With
        End With
    End Sub
    ''' <summary>
    ''' Next Consecutivo per company is the current maximum plus one. With a maximum of 7 it returns
    ''' 8. A company with no rows gives 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sel_Id As New TQuery(_Transaccion.Conexion)
        Sel_Id.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
        Sel_Id.From(New TFrom("Eco_Articulo_Sugerido", "A", True))
        Sel_Id.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Sel_Id.Open Then
            ' MAX over zero rows still returns one row, holding NULL, which is why the check is
            ' IsDBNull rather than RowCount.
            If IsDBNull(Sel_Id.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sel_Id.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sel_Id.MSG_Error)
        End If
    End Function
End Class
