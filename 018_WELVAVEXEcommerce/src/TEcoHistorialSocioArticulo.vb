' Keeps a history of which articles a partner has looked at or used, per company and branch.
' Insert and Remove write and delete one history row, and both take their key values from the
' record held in Col. Lista reads the history back through a two-level query that joins article,
' image and branch-price tables and returns up to fifteen of the most recently updated articles.
' Failures are stored through Save_Msg and _MsgError, and the method returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos


Public Class TEcoHistorialSocioArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by Insert, Remove and Record_Load; callers fill it through Col before
    ''' calling Insert or Remove.
    ''' </summary>
    Private _Cols As TRegEcoHistorialSocioArticulo = New TRegEcoHistorialSocioArticulo

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegEcoHistorialSocioArticulo
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoHistorialSocioArticulo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one history row from the four key fields of _Cols; returns False and stores the query
    ''' error text when Execute fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim mQ As New TInsert(_Transaccion.Conexion)
            mQ.Table = "Eco_Historial_Socio_Articulo"
            mQ.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            mQ.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            mQ.Into("Socio_Id", New TValue(_Cols.Socio_Id))
            mQ.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            ' The update stamp comes from the application clock at insert time, not from a value
            ' in _Cols, so Lista orders by when the row was written.
            mQ.Into("Historial_Fec_Actualizacion", New TValue(Now))
            If mQ.Execute() Then
                Return True
            Else
                Save_Msg(Me, mQ.MSG_Error, "Insert")
                _MsgError = mQ.MSG_Error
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
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every row whose company, branch, partner and article all equal the values in _Cols,
    ''' so all four must be set first.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim mQ As New TDelete(_Transaccion.Conexion)
            mQ.Table = "Eco_Historial_Socio_Articulo"
            mQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQ.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            mQ.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))
            mQ.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If mQ.Execute Then
                Return True
            Else
                Save_Msg(Me, mQ.MSG_Error, "Remove")
                _MsgError = mQ.MSG_Error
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
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the partner's recent articles with name, branch price, maximum price and one image
    ''' each, or Nothing when no row qualifies or the query throws; callers must test for Nothing
    ''' rather than an empty list.
    ''' </summary>
    Public Function Lista(pEmp_Id As Integer, pSuc_Id As Integer, pSocio_Id As Long) As List(Of TRegEcoHistorialSocioArticulo)
        Try

            Dim tListaRetorno As New List(Of TRegEcoHistorialSocioArticulo)()

            ' Inner joins drop any history row whose article has no catalog entry, no image row or
            ' no entry for the branch.
            Dim tJoin As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "B", True)
            With tJoin
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim tJoin1 As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "C", True)
            With tJoin1
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            Dim tJoin2 As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "D", True)
            With tJoin2
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            ' The inner query yields one row per image of each qualifying article and keeps only
            ' active articles (state "A") that are enabled for sale (AxS_Activo_Venta = 1).
            Dim tQuery2 As New TQuery(_Transaccion.Conexion)
            With tQuery2
                .Selected(New TField("A", "Socio_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("B", "Articulo_Precio_Maximo"))
                .Selected(New TField("D", "AxS_Precio1"))
                ' The window expression rides in the field text after Imagen_Path and adds a
                ' column named ImagenPrincipal. Within each article it numbers rows by newest
                ' update first, then by highest Imagen_Principal. For example, an article with
                ' three images whose main-image flags are 1, 0, 0 gets the number 1 on the row
                ' with flag 1.
                .Selected(New TField("C", "Imagen_Path, row_number() over( partition by A.Articulo_Id order by A.Historial_Fec_Actualizacion desc, C.Imagen_Principal desc ) ImagenPrincipal"))
                .Selected(New TField("A", "Historial_Fec_Actualizacion"))
                .From(New TFrom("Eco_Historial_Socio_Articulo", "A", True))
                .From(tJoin)
                .From(tJoin1)
                .From(tJoin2)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))
                .Where(New TField("B", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
                .Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' The outer query keeps only rows numbered 1, which leaves one image per article, then
            ' returns the fifteen newest by update date.
            Dim tQuery As New TQuery(_Transaccion.Conexion)
            With tQuery
                .Top = 15
                .Selected(New TField("tmp", "Socio_Id"))
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .From(New TFrom(tQuery2, "tmp"))
                .Where(New TField("ImagenPrincipal"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Historial_Fec_Actualizacion"), TipoOrden.Descendente)
            End With


            ' A query that opens but has zero rows is treated like no data and yields Nothing.
            If tQuery.Open AndAlso tQuery.RowCount > 0 Then
                For Each mRow As DataRow In tQuery.Data.Rows
                    Dim NewItem As New TRegEcoHistorialSocioArticulo()
                    NewItem.Socio_Id = mRow.Item("Socio_Id")
                    NewItem.Articulo_Id = mRow.Item("Articulo_Id")
                    NewItem.Articulo_Nombre = mRow.Item("Articulo_Nombre")
                    ' A null image path becomes an empty string, while the other columns are
                    ' assigned directly and would throw on a database null, which sends the method
                    ' to the Catch block.
                    NewItem.Articulo_Imagen = IIf(IsDBNull(mRow.Item("Imagen_Path")), String.Empty, mRow.Item("Imagen_Path"))
                    NewItem.Articulo_Precio = mRow.Item("AxS_Precio1")
                    NewItem.Articulo_Precio_Maximo = mRow.Item("Articulo_Precio_Maximo")
                    tListaRetorno.Add(NewItem)
                Next
            Else
                tListaRetorno = Nothing
            End If

            Return tListaRetorno
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the partner and article ids from the first row of the first table; Initialize
    ''' resets the other fields first. At least one row must be loaded, or Rows(0) throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim mRowData As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Socio_Id = mRowData("Socio_Id")
        _Cols.Articulo_Id = mRowData("Articulo_Id")
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
