' Keeps a per-company log of price changes. Each log has one header row in
' AXS_Bitacora_Precio_Encabezado and detail rows in AXS_Bitacora_Precio_Detalle, one per branch
' and article, each holding the previous and new values of six prices and six margins. Col holds
' the current header: Insert and Insert_Cambio_Precios write the header and then its details,
' ListKey loads one header into it, and the other queries filter by its Emp_Id and Bitacora_Id.
' Restaurar_Bitacora copies the previous values back into Articulo_x_Sucursal and marks the header
' as restored, all in one transaction. Public methods with bodies report failure by returning
' False or Nothing, with the text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TBitacoraPrecios
    Inherits TManagerTable
#Region ".. Propiedades .."
    ''' <summary>
    ''' The current log header. Its Emp_Id and Bitacora_Id are the keys that the queries, inserts
    ''' and updates below read. Insertar_Encabezado overwrites Bitacora_Id with the next free id.
    ''' Its Detalle dataset is the input of Insertar_Detalle.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegBitacoraPrecios
    ''' <summary>
    ''' The setter replaces the whole record. A caller that assigns a new one must set Emp_Id on it,
    ''' and Bitacora_Id for lookups, before calling methods that filter by those keys.
    ''' </summary>
    Public Property Col() As TRegBitacoraPrecios
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegBitacoraPrecios)
            _Cols = value
        End Set
    End Property
#End Region
#Region ".. Constructor .."
    ''' <summary>
    ''' The connection goes to the base class. Every command in this class is built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub
#End Region
#Region ".. Metodos .."
    ''' <summary>
    ''' The header goes first because Insertar_Encabezado stores the new Bitacora_Id in _Cols, and
    ''' Insertar_Detalle stamps that id on every detail row. The helpers only set _MsgError, so the
    ''' throws carry their message to the single Save_Msg call in the Catch. _Cols.Detalle must
    ''' already be filled, for example from Generar_Estructura_Detalle.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
    End Function
    Public Overrides Function Remove() As Boolean
    End Function
    ''' <summary>
    ''' Loads one header into _Cols by its current Emp_Id and Bitacora_Id. It returns True only when
    ''' a row is found. With no row it sets _Eof, stores "No hay datos", resets _Cols and returns
    ''' False, unlike List, which returns True on an empty result.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' The TCase builds an Estado column from Bitacora_Estado. The code "RE", which
            ' Modificar_Reversion writes, is shown as RESTAURADA, and APLICADA is given as the
            ' other result. Record_Load reads this Estado label, not the raw code that is also
            ' selected.
            Dim _TCase As New TCase(New TField("A", "Bitacora_Estado"), New TValue("APLICADA"), "Estado")
            _TCase.AddWhen(New TValue("RE"), New TValue("RESTAURADA"))
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Bitacora_Id"))
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Bitacora_Fecha"))
            Query.Selected(_TCase)
            Query.Selected(New TField("A", "Bitacora_XML"))
            Query.Selected(New TField("A", "Bitacora_Estado"))
            Query.Selected(New TField("A", "Bitacora_Fecha_Reversion"))
            Query.Selected(New TField("A", "Bitacora_Usuario_Reversion"))
            Query.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Emp_Id)))
            Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
            If Query.Open() Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs before the result is added.
                    ' This makes the result the table Record_Load finds first.
                    Me.Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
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
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the headers of Param.Empresa, joined to Seg_Usuario to show the user's name instead of
    ''' the id. An empty result still returns True, with _Eof set. _Cols is reset because these rows
    ''' are only for display and are not loaded into it.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _TCase As New TCase(New TField("A", "Bitacora_Estado"), New TValue("APLICADA"), "Estado")
            _TCase.AddWhen(New TValue("RE"), New TValue("RESTAURADA"))
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Bitacora_Id", "Id"))
            Query.Selected(New TField("B", "Usuario_Nombre", "Usuario"))
            Query.Selected(New TField("A", "Bitacora_Fecha", "Fecha"))
            Query.Selected(_TCase)
            Query.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
            Query.From(New TFrom("Seg_Usuario", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            ' TipoFiltro chooses one extra filter. _Id matches Bitacora_Id exactly, and _Nombre
            ' matches user names Parecido to Param.Nombre. Any other value lists every log of the
            ' company.
            If Param.TipoFiltro = TParam._Id Then
                Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam._Nombre Then
                Query.Where(New TField("B", "Usuario_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' Newest logs come first. Logs with the same date are ordered by user name.
            Query.OrdenBy("A", "Bitacora_Fecha", TipoOrden.Descendente)
            Query.OrdenBy("B", "Usuario_Nombre")
            If Query.Open() Then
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
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills two lookup tables for choosing a detail filter: Sucursales (branches) and Articulos
    ''' (articles) that appear in the detail of the log in _Cols, with names taken from Sucursal and
    ''' Articulo_Info. Both tables are appended to _Data without clearing it. If the branch query
    ''' succeeds and the article query fails, Sucursales stays in _Data and the method returns
    ''' False.
    ''' </summary>
    Public Function ConsultarSucursalesArticulos() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            ' Distinct is needed because a branch or article repeats across detail rows. For
            ' example, five articles logged for branch 2 give one row for branch 2.
            Query.Distinct = True
            Query.Selected(New TField("A", "Suc_Id", "Id"))
            Query.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            Query.From(New TFrom("AXS_Bitacora_Precio_Detalle", "A", True))
            Query.From(New TFrom("Sucursal", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Emp_Id)))
            Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            If Query.Open() Then
                Dim nRow As DataRow = Nothing
                nRow = Query.Data.NewRow
                ' The "Todas" row with Id 0 goes first. Consultar_Detalle skips the branch filter
                ' when pSuc_Id is 0, so picking this row shows every branch.
                nRow("Id") = 0
                nRow("Nombre") = "Todas"
                Query.Data.Rows.InsertAt(nRow, 0)
                Query.Data.TableName = "Sucursales"
                _Data.Tables.Add(Query.Data)

                ' A fresh TQuery is built because the first one still holds the branch query's
                ' fields and filters.
                Query = New TQuery(_Transaccion.Conexion)
                Query.Distinct = True
                Query.Selected(New TField("A", "Articulo_Id", "Id"))
                Query.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                Query.From(New TFrom("AXS_Bitacora_Precio_Detalle", "A", True))
                Query.From(New TFrom("Articulo_Info", "B", True))
                Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Emp_Id)))
                Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
                Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                If Query.Open() Then
                    nRow = Query.Data.NewRow
                    nRow("Id") = ""
                    nRow("Nombre") = "Todos"
                    Query.Data.Rows.InsertAt(nRow, 0)
                    Query.Data.TableName = "Articulos"
                    _Data.Tables.Add(Query.Data)
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ConsultarSucursalesArticulos")
                    _MsgError = Query.MSG_Error
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ConsultarSucursalesArticulos")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the detail lines of the log in _Cols for a single price level, with the previous and
    ''' new margin and price side by side. A pSuc_Id of 0 or an empty pArticulo_Id leaves that
    ''' filter out, matching the first rows added by ConsultarSucursalesArticulos.
    ''' </summary>
    Public Function Consultar_Detalle(ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrecio_Id As Integer) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Detalle_Id", "Id"))
            ' The display columns join the id and the name with "-" as the separator, under the
            ' headings Sucursal and Artículo.
            Query.Selected(New TConcat("A", "Suc_Id", "B", "Suc_Nombre", "Sucursal", "-"))
            Query.Selected(New TConcat("A", "Articulo_Id", "C", "Articulo_Nombre", "Artículo", "-"))
            ' Column names are built from pPrecio_Id. With 3, the four columns read
            ' Articulo_Margen3_Ant, Articulo_Precio3_Ant, Articulo_Margen3 and Articulo_Precio3.
            ' The fixed aliases give the result the same shape for any level. Lista_Detalle and
            ' Generar_Estructura_Detalle use levels 1 to 6.
            Query.Selected(New TField("A", "Articulo_Margen" & pPrecio_Id & "_Ant", "Margen_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio" & pPrecio_Id & "_Ant", "Precio_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen" & pPrecio_Id & "", "Margen"))
            Query.Selected(New TField("A", "Articulo_Precio" & pPrecio_Id & "", "Precio"))
            Query.From(New TFrom("AXS_Bitacora_Precio_Detalle", "A", True))
            Query.From(New TFrom("Sucursal", "B", True))
            Query.From(New TFrom("Articulo_Info", "C", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Emp_Id)))
            Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
            If pSuc_Id <> 0 Then
                Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue((pSuc_Id)))
            End If
            If pArticulo_Id <> "" Then
                Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue((pArticulo_Id)))
            End If
            ' These four conditions match each detail row to its branch and article of the same
            ' company. Detail rows with no matching Sucursal or Articulo_Info row are left out of
            ' the result.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Query.OrdenBy("B", "Suc_Nombre")
            Query.OrdenBy("C", "Articulo_Nombre")
            If Query.Open() Then
                ' The result is appended without clearing _Data, so each call adds one more table.
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Consultar_Detalle")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty "Detalle" table whose column names match the ones Insertar_Detalle reads
    ''' from each row. The caller fills one row per branch and article and puts the dataset in
    ''' Col.Detalle before calling Insert. Renaming a column here needs the same change in
    ''' Insertar_Detalle. Suc_Id is Int16, and all price and margin columns are Double.
    ''' </summary>
    Public Function Generar_Estructura_Detalle() As DataSet
        Try
            Dim ds As New DataSet
            Dim _Tabla As New DataTable("Detalle")
            _Tabla.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int16")))
            _Tabla.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
            _Tabla.Columns.Add(New DataColumn("Precio1_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio2_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio3_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio4_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio5_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio6_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio1", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio2", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio3", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio4", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio5", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Precio6", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen1_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen2_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen3_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen4_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen5_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen6_Ant", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen1", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen2", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen3", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen4", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen5", Type.GetType("System.Double")))
            _Tabla.Columns.Add(New DataColumn("Margen6", Type.GetType("System.Double")))
            ds.Tables.Add(_Tabla)
            Return ds
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same order as Insert: the header first, so its new Bitacora_Id is in _Cols. The details then
    ''' come from the table named by pTablaTemporal instead of Col.Detalle. This method does not
    ''' call Save_Msg itself. Insertar_Detalle_Cambio_Precios logs its own errors.
    ''' </summary>
    Public Function Insert_Cambio_Precios(ByVal pTablaTemporal As String) As Boolean
        Try
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Cambio_Precios(pTablaTemporal) Then Throw New Exception(_MsgError)
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the logs of one user in one company as records, newest first. It returns an empty
    ''' list when there are none, and Nothing on failure, with the message in _MsgError.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegBitacoraPrecios)
        Try
            Dim _Tabla As New List(Of TRegBitacoraPrecios)
            ' Here the TCase is aliased Bitacora_Estado, so the mapping below puts the label into
            ' Estado. The raw status code is not selected in this query.
            Dim _TCase As New TCase(New TField("A", "Bitacora_Estado"), New TValue("APLICADA"), "Bitacora_Estado")
            _TCase.AddWhen(New TValue("RE"), New TValue("RESTAURADA"))
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Bitacora_Id"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Usuario_Id"))
            Query.Selected(New TField("A", "Bitacora_Fecha"))
            Query.Selected(_TCase)
            Query.Selected(New TField("A", "Bitacora_XML"))
            Query.Selected(New TField("A", "Bitacora_Fecha_Reversion"))
            Query.Selected(New TField("A", "Bitacora_Usuario_Reversion"))
            Query.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            Query.OrdenBy("A", "Bitacora_Fecha", TipoOrden.Descendente)
            If Query.Open() Then
                _Tabla = (From _Rows In Query.Data.Rows
                         Select New TRegBitacoraPrecios With {.Bitacora_Id = _Rows("Bitacora_Id"), _
                                              .Emp_Id = _Rows("Emp_Id"), _
                                              .Usuario_Id = _Rows("Usuario_Id"), _
                                              .Fecha = _Rows("Bitacora_Fecha"), _
                                              .Estado = _Rows("Bitacora_Estado"), _
                                              .XML = _Rows("Bitacora_XML"), _
                                              .Fecha_Reversion = _Rows("Bitacora_Fecha_Reversion"), _
                                              .Usuario_Reversion = _Rows("Bitacora_Usuario_Reversion")}).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If
            Return _Tabla
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every detail line of the log whose Bitacora_Id is in _Cols, with all six price and
    ''' margin levels before and after the change. Only Bitacora_Id is used as a filter. It returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function Lista_Detalle() As List(Of TRegAxSBitacoraPrecioDetalle)
        Try
            Dim _Tabla As New List(Of TRegAxSBitacoraPrecioDetalle)
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Detalle_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("A", "Articulo_Precio1_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio2_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio3_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio4_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio5_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio6_Ant"))
            Query.Selected(New TField("A", "Articulo_Precio1"))
            Query.Selected(New TField("A", "Articulo_Precio2"))
            Query.Selected(New TField("A", "Articulo_Precio3"))
            Query.Selected(New TField("A", "Articulo_Precio4"))
            Query.Selected(New TField("A", "Articulo_Precio5"))
            Query.Selected(New TField("A", "Articulo_Precio6"))
            Query.Selected(New TField("A", "Articulo_Margen1_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen2_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen3_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen4_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen5_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen6_Ant"))
            Query.Selected(New TField("A", "Articulo_Margen1"))
            Query.Selected(New TField("A", "Articulo_Margen2"))
            Query.Selected(New TField("A", "Articulo_Margen3"))
            Query.Selected(New TField("A", "Articulo_Margen4"))
            Query.Selected(New TField("A", "Articulo_Margen5"))
            Query.Selected(New TField("A", "Articulo_Margen6"))
            Query.From(New TFrom("AXS_Bitacora_Precio_Detalle", "A", True))
            Query.Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
            If Query.Open() Then
                ' Each column maps by name: Articulo_PrecioN goes to PrecioN, Articulo_MargenN
                ' goes to MargenN, and Detalle_Id goes to DestalleId.
                _Tabla = (From _Rows In Query.Data.Rows
                         Select New TRegAxSBitacoraPrecioDetalle With {.DestalleId = _Rows("Detalle_Id"), _
                                                                       .SucId = _Rows("Suc_Id"), _
                                                                       .ArticuloId = _Rows("Articulo_Id"), _
                                                                       .Precio1_Ant = _Rows("Articulo_Precio1_Ant"), _
                                                                       .Precio2_Ant = _Rows("Articulo_Precio2_Ant"), _
                                                                       .Precio3_Ant = _Rows("Articulo_Precio3_Ant"), _
                                                                       .Precio4_Ant = _Rows("Articulo_Precio4_Ant"), _
                                                                       .Precio5_Ant = _Rows("Articulo_Precio5_Ant"), _
                                                                       .Precio6_Ant = _Rows("Articulo_Precio6_Ant"), _
                                                                       .Precio1 = _Rows("Articulo_Precio1"), _
                                                                       .Precio2 = _Rows("Articulo_Precio2"), _
                                                                       .Precio3 = _Rows("Articulo_Precio3"), _
                                                                       .Precio4 = _Rows("Articulo_Precio4"), _
                                                                       .Precio5 = _Rows("Articulo_Precio5"), _
                                                                       .Precio6 = _Rows("Articulo_Precio6"), _
                                                                       .Margen1_Ant = _Rows("Articulo_Margen1_Ant"), _
                                                                       .Margen2_Ant = _Rows("Articulo_Margen2_Ant"), _
                                                                       .Margen3_Ant = _Rows("Articulo_Margen3_Ant"), _
                                                                       .Margen4_Ant = _Rows("Articulo_Margen4_Ant"), _
                                                                       .Margen5_Ant = _Rows("Articulo_Margen5_Ant"), _
                                                                       .Margen6_Ant = _Rows("Articulo_Margen6_Ant"), _
                                                                       .Margen1 = _Rows("Articulo_Margen1"), _
                                                                       .Margen2 = _Rows("Articulo_Margen2"), _
                                                                       .Margen3 = _Rows("Articulo_Margen3"), _
                                                                       .Margen4 = _Rows("Articulo_Margen4"), _
                                                                       .Margen5 = _Rows("Articulo_Margen5"), _
                                                                       .Margen6 = _Rows("Articulo_Margen6")}).ToList
            Else
                Throw New Exception(Query.MSG_Error)
            End If
            Return _Tabla
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Detalle")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Undoes a logged change. Articulo_x_Sucursal gets back the previous prices and margins, then
    ''' the header is marked as restored. Both steps run in one transaction, so any failure rolls
    ''' back both. _Cols must hold Emp_Id, Bitacora_Id and Usuario_Reversion, for example after
    ''' ListKey and setting the user on Col.
    ''' </summary>
    Public Function Restaurar_Bitacora() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim _Update As New TUpdate(_Transaccion.Conexion)
            _Update.Table = "Articulo_x_Sucursal"
            ' For each of the six levels, AxS_MargenN takes Articulo_MargenN_Ant and AXS_PrecioN
            ' takes Articulo_PrecioN_Ant. For example, a row logged with Precio2_Ant 10.5 and
            ' Precio2 12 gets AXS_Precio2 set back to 10.5. The new values in the log are not
            ' read.
            _Update.SetValue("AxS_Margen1", New TField("B", "Articulo_Margen1_Ant"))
            _Update.SetValue("AxS_Margen2", New TField("B", "Articulo_Margen2_Ant"))
            _Update.SetValue("AxS_Margen3", New TField("B", "Articulo_Margen3_Ant"))
            _Update.SetValue("AxS_Margen4", New TField("B", "Articulo_Margen4_Ant"))
            _Update.SetValue("AxS_Margen5", New TField("B", "Articulo_Margen5_Ant"))
            _Update.SetValue("AxS_Margen6", New TField("B", "Articulo_Margen6_Ant"))
            _Update.SetValue("AXS_Precio1", New TField("B", "Articulo_Precio1_Ant"))
            _Update.SetValue("AXS_Precio2", New TField("B", "Articulo_Precio2_Ant"))
            _Update.SetValue("AXS_Precio3", New TField("B", "Articulo_Precio3_Ant"))
            _Update.SetValue("AXS_Precio4", New TField("B", "Articulo_Precio4_Ant"))
            _Update.SetValue("AXS_Precio5", New TField("B", "Articulo_Precio5_Ant"))
            _Update.SetValue("AXS_Precio6", New TField("B", "Articulo_Precio6_Ant"))
            _Update.From(New TFrom("Articulo_x_Sucursal", "A", True))
            _Update.From(New TFrom("AXS_Bitacora_Precio_Detalle", "B", True))
            ' The company and log id select the detail rows, and the other three conditions match
            ' each one to its branch and article row in Articulo_x_Sucursal. Articles of the log
            ' with no such row are not changed.
            _Update.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Emp_Id)))
            _Update.Where(New TField("B", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue((_Cols.Bitacora_Id)))
            _Update.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            _Update.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Update.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If Not _Update.Execute() Then
                Throw New Exception(_Update.MSG_Error)
            End If


            ' This runs after the price update and inside the same transaction, so the status
            ' changes only when the prices were restored. If it fails, the rollback in the Catch
            ' also undoes the price update.
            If Not Modificar_Reversion() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Restaurar_Bitacora")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets _Cols and then copies row 0 of the first table into it. ListKey calls it only when a
    ''' row exists. Estado reads the TCase alias, so it holds the label rather than the stored code.
    ''' Detalle is set to Nothing; detail rows are read separately through Lista_Detalle or
    ''' Consultar_Detalle.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Bitacora_Id = .Item("Bitacora_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Fecha = .Item("Bitacora_Fecha")
            _Cols.XML = .Item("Bitacora_XML")
            _Cols.Estado = .Item("Estado")
            _Cols.Fecha_Reversion = .Item("Bitacora_Fecha_Reversion")
            _Cols.Usuario_Reversion = .Item("Bitacora_Usuario_Reversion")
            _Cols.Detalle = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Ids are numbered per company: the highest Bitacora_Id for _Cols.Emp_Id plus one. For
    ''' example, a maximum of 41 gives 42. A company with no logs gets 1, because MAX returns NULL,
    ''' and a failed query throws its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
        Query.From(New TFrom("AXS_Bitacora_Precio_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Query.Open Then
            If Not IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return Query.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If

    End Function
#End Region
#Region ".. Metodos Privados .."
    ''' <summary>
    ''' Marks the header in _Cols as restored. It sets status "RE", which the TCase queries show as
    ''' RESTAURADA, takes the reversion user from _Cols.Usuario_Reversion, and stamps the reversion
    ''' date. Errors only go to _MsgError; Restaurar_Bitacora turns them into an exception.
    ''' </summary>
    Private Function Modificar_Reversion() As Boolean
        Try
            Dim nUpdate As New TUpdate(_Transaccion.Conexion)
            nUpdate.Table = "AXS_Bitacora_Precio_Encabezado"
            nUpdate.SetValue("Bitacora_Estado", New TValue("RE"))
            ' Getdate() is passed as a field rather than a value, so the reversion date is the
            ' database server's current time.
            nUpdate.SetValue("Bitacora_Fecha_Reversion", New TField("Getdate()"))
            nUpdate.SetValue("Bitacora_Usuario_Reversion", New TValue(_Cols.Usuario_Reversion))
            ' Both keys are needed because ids are numbered per company (see GetNext_Identity).
            ' The same Bitacora_Id can exist under several Emp_Id values.
            nUpdate.Where(New TField("Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
            nUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If Not nUpdate.Execute() Then
                Throw New Exception(nUpdate.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the next id for _Cols.Emp_Id and stores it in _Cols.Bitacora_Id before inserting. This
    ''' lets the detail inserts and later queries use the same id. If GetNext_Identity throws on a
    ''' failed query, the exception is caught here and the method returns False with the message.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            _Cols.Bitacora_Id = GetNext_Identity()
            oInsert.Table = "AXS_Bitacora_Precio_Encabezado"
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Bitacora_Id", New TValue(_Cols.Bitacora_Id))
            oInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            oInsert.Into("Bitacora_Fecha", New TValue(_Cols.Fecha))
            ' Single quotes are removed from the XML before it is wrapped in TConjuntoString, so
            ' the stored text never contains one. For example, a value written as 5'6 is stored as
            ' 56.
            oInsert.Into("Bitacora_XML", New TConjuntoString(Replace(_Cols.XML, "'", "")))
            ' Estado, Fecha_Reversion and Usuario_Reversion are written exactly as the caller left
            ' them in _Cols.
            oInsert.Into("Bitacora_Estado", New TValue(_Cols.Estado))
            oInsert.Into("Bitacora_Fecha_Reversion", New TValue(_Cols.Fecha_Reversion))
            oInsert.Into("Bitacora_Usuario_Reversion", New TValue(_Cols.Usuario_Reversion))
            If oInsert.Execute Then
                Return True
            Else
                _MsgError = oInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs one INSERT per row of the Detalle table in _Cols.Detalle and numbers Detalle_Id 1, 2, 3
    ''' in row order. It stops at the first failed row, with its error in _MsgError. If Detalle is
    ''' Nothing or has no Detalle table, the access throws and the method returns False. With zero
    ''' rows it inserts nothing and returns True.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim _Row As DataRow = Nothing
            ' The counter starts at 1 and advances only after a successful Execute, so the stored
            ' ids have no gaps.
            Dim _ConsecutivoDetalle As Integer = 1
            For Each _Row In _Cols.Detalle.Tables("Detalle").Rows
                oInsert.Table = "AXS_Bitacora_Precio_Detalle"
                oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                oInsert.Into("Bitacora_Id", New TValue(_Cols.Bitacora_Id))
                oInsert.Into("Detalle_Id", New TValue(_ConsecutivoDetalle))
                oInsert.Into("Suc_Id", New TValue(_Row.Item("Suc_Id")))
                oInsert.Into("Articulo_Id", New TValue(_Row.Item("Articulo_Id")))
                oInsert.Into("Articulo_Precio1_Ant", New TValue(_Row.Item("Precio1_Ant")))
                oInsert.Into("Articulo_Precio2_Ant", New TValue(_Row.Item("Precio2_Ant")))
                oInsert.Into("Articulo_Precio3_Ant", New TValue(_Row.Item("Precio3_Ant")))
                oInsert.Into("Articulo_Precio4_Ant", New TValue(_Row.Item("Precio4_Ant")))
                oInsert.Into("Articulo_Precio5_Ant", New TValue(_Row.Item("Precio5_Ant")))
                oInsert.Into("Articulo_Precio6_Ant", New TValue(_Row.Item("Precio6_Ant")))
                oInsert.Into("Articulo_Precio1", New TValue(_Row.Item("Precio1")))
                oInsert.Into("Articulo_Precio2", New TValue(_Row.Item("Precio2")))
                oInsert.Into("Articulo_Precio3", New TValue(_Row.Item("Precio3")))
                oInsert.Into("Articulo_Precio4", New TValue(_Row.Item("Precio4")))
                oInsert.Into("Articulo_Precio5", New TValue(_Row.Item("Precio5")))
                oInsert.Into("Articulo_Precio6", New TValue(_Row.Item("Precio6")))
                oInsert.Into("Articulo_Margen1_Ant", New TValue(_Row.Item("Margen1_Ant")))
                oInsert.Into("Articulo_Margen2_Ant", New TValue(_Row.Item("Margen2_Ant")))
                oInsert.Into("Articulo_Margen3_Ant", New TValue(_Row.Item("Margen3_Ant")))
                oInsert.Into("Articulo_Margen4_Ant", New TValue(_Row.Item("Margen4_Ant")))
                oInsert.Into("Articulo_Margen5_Ant", New TValue(_Row.Item("Margen5_Ant")))
                oInsert.Into("Articulo_Margen6_Ant", New TValue(_Row.Item("Margen6_Ant")))
                oInsert.Into("Articulo_Margen1", New TValue(_Row.Item("Margen1")))
                oInsert.Into("Articulo_Margen2", New TValue(_Row.Item("Margen2")))
                oInsert.Into("Articulo_Margen3", New TValue(_Row.Item("Margen3")))
                oInsert.Into("Articulo_Margen4", New TValue(_Row.Item("Margen4")))
                oInsert.Into("Articulo_Margen5", New TValue(_Row.Item("Margen5")))
                oInsert.Into("Articulo_Margen6", New TValue(_Row.Item("Margen6")))
                If oInsert.Execute Then
                    ' The same TInsert is reused for every row, so it is cleared after each
                    ' successful row before the next row's Into calls. Table is set again at the
                    ' top of each pass.
                    oInsert.Clear()
                    _ConsecutivoDetalle += 1
                Else
                    _MsgError = oInsert.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the detail in two set-based commands instead of a row loop. First, an INSERT from the
    ''' temporary table copies the previous values and sets the new ones to zero. Then an UPDATE
    ''' joined to Articulo_x_Sucursal fills the new values from the current prices and margins. The
    ''' temporary table must provide Emp_Id, Suc_Id, Articulo_Id and PrecioN_Ant and MargenN_Ant for
    ''' N from 1 to 6.
    ''' </summary>
    Private Function Insertar_Detalle_Cambio_Precios(ByVal pTablaTemporal As String) As Boolean
        Try
            '---------------------- Insertar Tabla de Precios Anterior
            Dim _Query As New TQuery(_Transaccion.Conexion)
            With _Query
                .Selected(New TField("TMP", "Emp_Id"))
                ' Detalle_Id comes from ROW_NUMBER ordered by Articulo_Id, numbering the rows 1 to
                ' n. For example, rows for articles B, A and C get A=1, B=2, C=3. It is passed as
                ' raw text with an empty table alias because it is an expression, not a column.
                .Selected(New TField("", "Row_Number() Over(Order By Articulo_Id) Detalle_Id"))
                .Selected(New TField("TMP", "Suc_Id"))
                .Selected(New TField("TMP", "Articulo_Id"))
                .Selected(New TField("TMP", "Precio1_Ant"))
                .Selected(New TField("TMP", "Precio2_Ant"))
                .Selected(New TField("TMP", "Precio3_Ant"))
                .Selected(New TField("TMP", "Precio4_Ant"))
                .Selected(New TField("TMP", "Precio5_Ant"))
                .Selected(New TField("TMP", "Precio6_Ant"))
                .Selected(New TField("TMP", "Margen1_Ant"))
                .Selected(New TField("TMP", "Margen2_Ant"))
                .Selected(New TField("TMP", "Margen3_Ant"))
                .Selected(New TField("TMP", "Margen4_Ant"))
                .Selected(New TField("TMP", "Margen5_Ant"))
                .Selected(New TField("TMP", "Margen6_Ant"))
                .From(New TFrom(pTablaTemporal, "TMP", True))
            End With
            ' The select above is nested as the source aliased TMP. Emp_Id is taken from each
            ' temporary row, while Bitacora_Id is the header id just stored in _Cols.
            With New TInsert(_Transaccion.Conexion)
                .Table = "AXS_Bitacora_Precio_Detalle"
                .Into("Emp_Id", New TField("TMP", "Emp_Id"))
                .Into("Bitacora_Id", New TValue(_Cols.Bitacora_Id))
                .Into("Detalle_Id", New TField("TMP", "Detalle_Id"))
                .Into("Suc_Id", New TField("TMP", "Suc_Id"))
                .Into("Articulo_Id", New TField("TMP", "Articulo_Id"))
                .Into("Articulo_Precio1_Ant", New TField("TMP", "Precio1_Ant"))
                .Into("Articulo_Precio2_Ant", New TField("TMP", "Precio2_Ant"))
                .Into("Articulo_Precio3_Ant", New TField("TMP", "Precio3_Ant"))
                .Into("Articulo_Precio4_Ant", New TField("TMP", "Precio4_Ant"))
                .Into("Articulo_Precio5_Ant", New TField("TMP", "Precio5_Ant"))
                .Into("Articulo_Precio6_Ant", New TField("TMP", "Precio6_Ant"))
                ' New prices and margins start at 0 so that the rows can be inserted. The update
                ' below replaces them.
                .Into("Articulo_Precio1", New TValue(0))
                .Into("Articulo_Precio2", New TValue(0))
                .Into("Articulo_Precio3", New TValue(0))
                .Into("Articulo_Precio4", New TValue(0))
                .Into("Articulo_Precio5", New TValue(0))
                .Into("Articulo_Precio6", New TValue(0))
                .Into("Articulo_Margen1_Ant", New TField("TMP", "Margen1_Ant"))
                .Into("Articulo_Margen2_Ant", New TField("TMP", "Margen2_Ant"))
                .Into("Articulo_Margen3_Ant", New TField("TMP", "Margen3_Ant"))
                .Into("Articulo_Margen4_Ant", New TField("TMP", "Margen4_Ant"))
                .Into("Articulo_Margen5_Ant", New TField("TMP", "Margen5_Ant"))
                .Into("Articulo_Margen6_Ant", New TField("TMP", "Margen6_Ant"))
                .Into("Articulo_Margen1", New TValue(0))
                .Into("Articulo_Margen2", New TValue(0))
                .Into("Articulo_Margen3", New TValue(0))
                .Into("Articulo_Margen4", New TValue(0))
                .Into("Articulo_Margen5", New TValue(0))
                .Into("Articulo_Margen6", New TValue(0))
                .From(New TFrom(_Query, "TMP"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            '------------------------ Actualizar Tabla con precios Nuevos
            Dim _Join As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AXS", True)
            With _Join
                .Where(New TField("ASBPD", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXS", "Emp_Id"))
                .Where(New TField("ASBPD", "Suc_Id"), OperadoresFiltros.Igual, New TField("AXS", "Suc_Id"))
                .Where(New TField("ASBPD", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
            End With
            With New TUpdate(_Transaccion.Conexion)
                .Table = "AXS_Bitacora_Precio_Detalle"
                .SetValue("Articulo_Precio1", New TField("AXS", "AxS_Precio1"))
                .SetValue("Articulo_Precio2", New TField("AXS", "AxS_Precio2"))
                .SetValue("Articulo_Precio3", New TField("AXS", "AxS_Precio3"))
                .SetValue("Articulo_Precio4", New TField("AXS", "AxS_Precio4"))
                .SetValue("Articulo_Precio5", New TField("AXS", "AxS_Precio5"))
                .SetValue("Articulo_Precio6", New TField("AXS", "AxS_Precio6"))
                .SetValue("Articulo_Margen1", New TField("AXS", "AxS_Margen1"))
                .SetValue("Articulo_Margen2", New TField("AXS", "AxS_Margen2"))
                .SetValue("Articulo_Margen3", New TField("AXS", "AxS_Margen3"))
                .SetValue("Articulo_Margen4", New TField("AXS", "AxS_Margen4"))
                .SetValue("Articulo_Margen5", New TField("AXS", "AxS_Margen5"))
                .SetValue("Articulo_Margen6", New TField("AXS", "AxS_Margen6"))
                .From(New TFrom("AXS_Bitacora_Precio_Detalle", "ASBPD", True))
                .From(_Join)
                ' Only the rows of this log are updated. The new values are whatever
                ' Articulo_x_Sucursal holds at the moment this command runs.
                .Where(New TField("ASBPD", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("ASBPD", "Bitacora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bitacora_Id))
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
