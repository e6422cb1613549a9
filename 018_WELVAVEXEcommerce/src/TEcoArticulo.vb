' Reads and writes rows of the Eco_Articulo table, one article at a time, keyed by company id
' (Emp_Id) and article id (Articulo_Id). The class inherits TManagerTable and keeps one record
' buffer, _Cols, which callers fill through Col before calling Insert, Modify, Remove, ListKey or
' ListKeyArticulo. Every statement runs on _Transaccion.Conexion. Failures come back as False or
' Nothing, with the text in _MsgError and passed to Save_Msg, not as exceptions. Remove first
' clears five related article tables in a fixed order and deletes the article row only if all five
' succeed.
#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

#End Region

Partial Public Class TEcoArticulo


#Region "   Atributos  "

    Inherits WELVAVEX.AccesoTablas.TManagerTable


    '-- Columnas de la tabla 
    Private _Cols As WELVAVEX.AccesoTablas.TRegEcoArticulo

    '-- Constructor de la clase 
    Public Sub New(ByVal pConexion As Acceso_Generico)
        ' The base class is built first because the methods below use the inherited _Transaccion,
        ' _Data, _Eof and _MsgError.
        MyBase.New(pConexion)

        ' Starts with an empty record, so Col returns a usable buffer before any caller assigns
        ' one.
        _Cols = New WELVAVEX.AccesoTablas.TRegEcoArticulo

    End Sub


#End Region

#Region "   Propiedades "

    '-- Columnas de la tabla
    Public Property Col() As TRegEcoArticulo
        Get
            ' Callers read loaded values here after ListKey or ListKeyArticulo returns True.
            Return _Cols
        End Get
        Set(ByVal Value As TRegEcoArticulo)
            ' Setting a record here decides the key and values that the next Insert, Modify,
            ' Remove or lookup will use.
            _Cols = Value
        End Set
    End Property

#End Region

#Region "   Metodos de la table "

    Public Overrides Function Insert() As Boolean
        Try
            Dim sql As New TInsert(_Transaccion.Conexion)


            ' GetNext_Identity runs before any column is added, so if it throws, the Catch reports
            ' the error and nothing is sent to the database.
            _Cols.Consecutivo = GetNext_Identity()

            sql.Table = "Eco_Articulo"
            ' Emp_Id and Articulo_Id are taken from the buffer as the caller set them; Insert does
            ' not generate the article id. The same pair is the key that Modify, Remove and
            ' ListKey filter on.
            sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            sql.Into("Articulo_Nombre", New TValue(_Cols.Nombre))
            sql.Into("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            sql.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sql.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            sql.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            sql.Into("Casa_Id", New TValue(_Cols.Casa_Id))
            sql.Into("Depto_Id", New TValue(_Cols.Departamento_Id))
            sql.Into("Articulo_Codigo_Principal", New TValue(_Cols.Codigo_Principal))
            sql.Into("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))
            sql.Into("Articulo_Nuevo_Eco", New TValue(_Cols.Nuevo_Eco))
            sql.Into("Articulo_Nuevo_Eco_FecInicial", New TValue(_Cols.Nuevo_Eco_FecInicial))
            sql.Into("Articulo_Nuevo_Eco_FecFinal", New TValue(_Cols.Nuevo_Eco_FecFinal))
            sql.Into("Articulo_TopVentas", New TValue(_Cols.TopVentas))
            sql.Into("Articulo_TopVentas_Mostrar", New TValue(_Cols.TopVentas_Mostrar))
            sql.Into("Articulo_Estado", New TValue(_Cols.Estado))
            sql.Into("Articulo_Peso_Empaque", New TValue(_Cols.Peso))
            sql.Into("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa))
            sql.Into("Articulo_Variable", New TValue(_Cols.Variable))
            sql.Into("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))

            ' On failure, the builder's own error text is logged under the name "Insert" and also
            ' kept in _MsgError for the caller.
            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Insert")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including one thrown while building the statement, is turned into a
            ' False return; ex.Source is logged as the location.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes every non-key column from the buffer. Emp_Id and Articulo_Id appear only in the
    ''' filter, so this method cannot change an article's key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim sql As New TUpdate(_Transaccion.Conexion)

            sql.Table = "Eco_Articulo"
            sql.SetValue("Articulo_Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            sql.SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sql.SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            sql.SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
            sql.SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
            sql.SetValue("Depto_Id", New TValue(_Cols.Departamento_Id))
            sql.SetValue("Articulo_Codigo_Principal", New TValue(_Cols.Codigo_Principal))
            sql.SetValue("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))
            sql.SetValue("Articulo_Nuevo_Eco", New TValue(_Cols.Nuevo_Eco))
            sql.SetValue("Articulo_Nuevo_Eco_FecInicial", New TValue(_Cols.Nuevo_Eco_FecInicial))
            sql.SetValue("Articulo_Nuevo_Eco_FecFinal", New TValue(_Cols.Nuevo_Eco_FecFinal))
            sql.SetValue("Articulo_TopVentas", New TValue(_Cols.TopVentas))
            sql.SetValue("Articulo_TopVentas_Mostrar", New TValue(_Cols.TopVentas_Mostrar))
            sql.SetValue("Articulo_Estado", New TValue(_Cols.Estado))
            sql.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso))
            sql.SetValue("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa))
            sql.SetValue("Articulo_Variable", New TValue(_Cols.Variable))
            sql.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            ' The row to update is chosen by company and article id, both taken from the buffer;
            ' set both before calling Modify.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Modify")
                _MsgError = sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The dependent rows go first, in this order: frequent questions, characteristics, suggested
    ''' articles, per-branch rows, then shipping cost. The Eco_Articulo row is deleted last.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            Dim EcoPregFrec As New TEcoPregFrecuentes(_Transaccion.Conexion)
            Dim EcoCaract As New TEcoCaracteristicas(_Transaccion.Conexion)
            Dim EcoArtSugeridos As New TEcoArticuloSugerido(_Transaccion.Conexion)
            Dim EcoGasto As New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            Dim EcoImg As New TEcoArticuloImagenes(_Transaccion.Conexion)
            Dim EcoSuc As New TEcoArticuloXSucursal(_Transaccion.Conexion)
            Dim sSQL As String = ""

            ' Each RemoveByArticulo call must return True before the next one runs. The first one
            ' that returns False skips the rest and falls through to the final Return False.
            If EcoPregFrec.RemoveByArticulo(_Cols.Emp_Id, _Cols.Articulo_Id) Then
                If EcoCaract.RemoveByArticulo(_Cols.Emp_Id, _Cols.Articulo_Id) Then
                    If EcoArtSugeridos.RemoveByArticulo(_Cols.Emp_Id, _Cols.Articulo_Id) Then
                        ' CInt converts the id because this helper takes an Integer; if the id is
                        ' not numeric, CInt throws and the Catch returns False.
                        If EcoSuc.RemoveByArticulo(_Cols.Emp_Id, CInt(_Cols.Articulo_Id)) Then
                            If EcoGasto.RemoveByArticulo(_Cols.Emp_Id, _Cols.Articulo_Id) Then
                                sql.Table = "Eco_Articulo"
                                sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                ' Only this final delete records an error message for this object;
                                ' the helper failures above do not.
                                If sql.Execute Then
                                    Return True
                                Else
                                    Save_Msg(Me, sql.MSG_Error, "Remove")
                                    _MsgError = sql.MSG_Error
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' This is reached when one of the related-table deletes returned False. _MsgError on
            ' this object is not updated on this path, so the reason is not available here.
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the full row for the buffer's company and article id. This includes
    ''' Articulo_OcultoSinExistencia_Eco, which Insert and Modify never write.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))
            sql.Selected(New TField("A", "Articulo_Nombre_Corto"))
            sql.Selected(New TField("A", "Categoria_Id"))
            sql.Selected(New TField("A", "SubCategoria_Id"))
            sql.Selected(New TField("A", "Marca_Id"))
            sql.Selected(New TField("A", "Casa_Id"))
            sql.Selected(New TField("A", "Depto_Id"))
            sql.Selected(New TField("A", "Articulo_Codigo_Principal"))
            sql.Selected(New TField("A", "Articulo_Sugerencia"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco_FecInicial"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco_FecFinal"))
            sql.Selected(New TField("A", "Articulo_TopVentas"))
            sql.Selected(New TField("A", "Articulo_TopVentas_Mostrar"))
            sql.Selected(New TField("A", "Articulo_Estado"))
            sql.Selected(New TField("A", "Articulo_Peso_Empaque"))
            sql.Selected(New TField("A", "Articulo_Descripcion_Completa"))
            sql.Selected(New TField("A", "Articulo_Variable"))
            sql.Selected(New TField("A", "Articulo_Visibilidad"))
            sql.Selected(New TField("A", "Articulo_OcultoSinExistencia_Eco"))

            sql.From(New TFrom("Eco_Articulo", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' Open returning False means the query itself failed. A query that succeeds but
            ' returns no rows is handled separately as "not found".
            If sql.Open Then
                If sql.RowCount > 0 Then

                    ' On a hit, _Eof is cleared, Clear runs before the result table is added to
                    ' _Data, and Record_Load then runs over the new data.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    Return True

                Else
                    ' On a miss, _Eof is set and the buffer is reset with Initialize, so stale
                    ' values from an earlier lookup do not stay in Col.
                    _Eof = True
                    _MsgError = "No hay datos"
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

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean


        Try


            ' Returns True for any Param without running a query; filtered lists come from
            ' ListFiltro.
            Return True


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns lightweight records holding only id, name and main code for one company, sorted by
    ''' name. No matching rows gives an empty list, while a failed query or an exception gives
    ''' Nothing.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegEcoArticulo)
        Try

            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim Lista As New List(Of TRegEcoArticulo)

            sql.Selected(New TField("A", "Articulo_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            ' The alias "Codico_Principal" must match the name read back from each row below;
            ' changing one without the other breaks the read.
            sql.Selected(New TField("A", "Articulo_Codigo_Principal", "Codico_Principal"))
            
            sql.From(New TFrom("Eco_Articulo", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Any TipoFiltro other than Nombre or Codigo adds no extra filter, so every article of
            ' the company is returned.
            If Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                ' For a code search, the text in Param.Nombre is compared for equality with
                ' Articulo_Id. For example, Nombre "1050" matches only the article whose id is
                ' 1050.
                sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            sql.OrdenBy(New TField("A", "Articulo_Nombre"), TipoOrden.Ascendente)

            If sql.Open Then
                For Each row As DataRow In sql.Data.Rows
                    Dim Registro As New TRegEcoArticulo
                    ' CStr throws on a database null, so a row with a null name or code ends the
                    ' whole call in the Catch with Nothing.
                    Registro.Articulo_Id = CStr(row.Item("Id"))
                    Registro.Nombre = CStr(row.Item("Nombre"))
                    Registro.Codigo_Principal = CStr(row.Item("Codico_Principal"))
                    Lista.Add(Registro)
                Next
            Else
                Lista = Nothing
            End If

            Return Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the same three fields as ListFiltro for every article of pEmp_Id, with no filter and
    ''' no sort order. Unlike ListFiltro, zero rows gives Nothing rather than an empty list, so
    ''' callers must test for Nothing.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer) As List(Of TRegEcoArticulo)
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim Registros As New List(Of TRegEcoArticulo)

            sql.Selected(New TField("A", "Articulo_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Articulo_Codigo_Principal", "Codico_Principal"))

            sql.From(New TFrom("Eco_Articulo", "A", True))
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            
            If sql.Open Then
                If sql.RowCount > 0 Then
                    For Each row As DataRow In sql.Data.Rows
                        Dim Registro As New TRegEcoArticulo
                        Registro.Articulo_Id = CStr(row.Item("Id"))
                        Registro.Nombre = CStr(row.Item("Nombre"))
                        Registro.Codigo_Principal = CStr(row.Item("Codico_Principal"))
                        Registros.Add(Registro)
                    Next
                Else
                    ' For example, a company with no articles gets Nothing here, whereas
                    ' ListFiltro with the same company returns a list with Count 0.
                    Registros = Nothing
                End If
            Else
                Registros = Nothing
            End If

            Return Registros

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the buffer's article only if it is linked to branch pSuc_Id, through an inner join on
    ''' company and article id. An article not assigned to that branch yields no row and is treated
    ''' as not found.
    ''' </summary>
    Public Function ListKeyArticulo(ByVal pSuc_Id As Integer) As Boolean
        Try
            ' The join condition pairs Emp_Id and Articulo_Id between the article table (A) and
            ' the branch table (B), so each article matches only its own branch rows.
            Dim join As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "B", True)
            join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            join.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))
            sql.Selected(New TField("A", "Articulo_Nombre_Corto"))
            sql.Selected(New TField("A", "Categoria_Id"))
            sql.Selected(New TField("A", "Marca_Id"))
            sql.Selected(New TField("A", "Casa_Id"))
            sql.Selected(New TField("A", "Depto_Id"))
            sql.Selected(New TField("A", "Articulo_Codigo_Principal"))
            sql.Selected(New TField("A", "Articulo_Sugerencia"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco_FecInicial"))
            sql.Selected(New TField("A", "Articulo_Nuevo_Eco_FecFinal"))
            sql.Selected(New TField("A", "Articulo_TopVentas_Mostrar"))
            sql.Selected(New TField("A", "Articulo_Estado"))
            sql.Selected(New TField("A", "Articulo_Peso_Empaque"))
            ' The branch's AxS_Top_Venta is returned under the alias Articulo_TopVentas, so the
            ' loaded data carries the per-branch value in the same column name that ListKey uses.
            ' SubCategoria_Id, the full description, Variable, Visibilidad and the
            ' hidden-without-stock flag are not selected here.
            sql.Selected(New TField("B", "AxS_Top_Venta", "Articulo_TopVentas"))

            sql.From(New TFrom("Eco_Articulo", "A", True))
            sql.From(join)
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Filtering on company, branch and article id means at most the rows for that one
            ' article in that one branch are returned.
            sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If sql.Open Then
                If sql.RowCount > 0 Then

                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Record_Load()
                    Return True

                Else
                    ' As in ListKey, a miss sets _Eof and resets the buffer so values from a
                    ' previous lookup are not kept.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The failure is logged under the name "ListKey", so log entries from this method
                ' and from ListKey look the same.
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

#End Region

End Class
