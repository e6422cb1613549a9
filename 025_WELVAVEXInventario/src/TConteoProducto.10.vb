' Reads and writes inventory count data through the AccesoDatos query builders, all over the
' connection of the shared _Transaccion. ListaXFechasxEstado loads count headers for the company
' and branch already set in _Cols. Modify_Detail and Modify_Detail_Mas_Uno each change the counted
' quantity of one INV_Conteo_Detalle row, identified by the keys already placed in _ColsDetalle.
' Toma_Fisica parses an XML request, inserts one header per branch through Insert, then runs
' Toma_Fisica_Ejecuta for each article and branch inside one transaction. Every method signals
' failure by returning False and leaving the message in _MsgError.
Partial Public Class TConteoProducto
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Lists count headers with their warehouse name, filtered by _Cols.Emp_id and _Cols.Suc_id, so
    ''' the caller must set those before calling. The date range is inclusive at both ends. Results
    ''' are sorted by warehouse name, then by count id.
    ''' </summary>
    Public Function ListaXFechasxEstado(pTipo As String, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As Boolean
        Dim Qy As AccesoDatos.TQuery

        Try
            Qy = New AccesoDatos.TQuery(_Transaccion.Conexion)

            Qy.Selected(New AccesoDatos.TField("A", "Bodega_id"))
            Qy.Selected(New AccesoDatos.TField("B", "Bodega_Nombre"))
            Qy.Selected(New AccesoDatos.TField("A", "Conteo_id", "Id"))
            Qy.Selected(New AccesoDatos.TField("A", "Conteo_Fecha", "Fecha"))
            Qy.Selected(New AccesoDatos.TField("A", "Conteo_Estado", "Estado"))

            Qy.From(New AccesoDatos.TFrom("Bodega", "B", True))
            Qy.From(New AccesoDatos.TFrom("INV_Conteo_Encabezado", "A", True))

            Qy.Where(New AccesoDatos.TField("B", "Emp_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Cols.Emp_id))
            Qy.Where(New AccesoDatos.TField("B", "Suc_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Cols.Suc_id))

            ' These conditions join each header to its warehouse on company, branch and warehouse
            ' id. The warehouse side is already pinned to the caller's company and branch.
            Qy.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TField("B", "Emp_id"))
            Qy.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TField("B", "Suc_id"))

            Qy.Where(New AccesoDatos.TField("A", "Bodega_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TField("B", "Bodega_id"))
            Qy.Where(New AccesoDatos.TField("A", "Conteo_Fecha"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(pFechaDesde))
            Qy.Where(New AccesoDatos.TField("A", "Conteo_Fecha"), AccesoDatos.OperadoresFiltros.MenorOIgual, New AccesoDatos.TValue(pFechaHasta))

            ' ToUpper makes the match case-insensitive, so "boletaje" selects type 1. Any other
            ' text, including an empty string, selects type 0.
            If pTipo.ToUpper = "BOLETAJE" Then
                Qy.Where(New AccesoDatos.TField("A", "Conteo_Tipo"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(1))
            Else
                Qy.Where(New AccesoDatos.TField("A", "Conteo_Tipo"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(0))
            End If

            If pEstado.Substring(0, 2).ToUpper <> "TO" Then
                Qy.Where(New AccesoDatos.TField("A", "Conteo_Estado"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEstado.Substring(0, 2).ToUpper))
            End If

            Qy.OrdenBy("B", "Bodega_Nombre", AccesoDatos.TipoOrden.Ascendente)
            Qy.OrdenBy("A", "Conteo_id", AccesoDatos.TipoOrden.Ascendente)

            ' On success, Clear runs before the query's table is added to _Data. _Cols is then
            ' reinitialised and _Eof reset, so reading starts from the new result.
            If Qy.Open() Then
                _Eof = False
                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListaXFechas")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the counted quantity with _ColsDetalle.Existencia_Conteo on the row that matches
    ''' all six key columns. It returns True whenever the statement executes, even if no row
    ''' matched. In that respect it differs from Modify_Detail_Mas_Uno.
    ''' </summary>
    Public Function Modify_Detail() As Boolean
        Dim Up As AccesoDatos.TUpdate
        Try
            Up = New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Up.Table = "INV_Conteo_Detalle"
            Up.SetValue("Detalle_Existencia_Conteo", New AccesoDatos.TValue(_ColsDetalle.Existencia_Conteo))
            Up.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Emp_id))
            Up.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Suc_id))
            Up.Where(New AccesoDatos.TField("Bodega_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Bodega_id))
            Up.Where(New AccesoDatos.TField("Conteo_Tipo"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Tipo))
            Up.Where(New AccesoDatos.TField("Conteo_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Conteo_id))
            Up.Where(New AccesoDatos.TField("Articulo_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Articulo_id))

            If Up.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Up.MSG_Error, "Modify_Detail")
                _MsgError = Up.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one to the stored count inside the UPDATE itself (Detalle_Existencia_Conteo + 1), so
    ''' the current value never has to be read first. For example, a stored 4 becomes 5.
    ''' </summary>
    Public Function Modify_Detail_Mas_Uno() As Boolean
        Dim Up As AccesoDatos.TUpdate
        Try
            Up = New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Up.Table = "INV_Conteo_Detalle"
            Up.SetValue("Detalle_Existencia_Conteo", New AccesoDatos.TExpOperation(New AccesoDatos.TField("Detalle_Existencia_Conteo"), AccesoDatos.OperacionExp.SUMA, New AccesoDatos.TValue(1)))
            Up.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Emp_id))
            Up.Where(New AccesoDatos.TField("Suc_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Suc_id))
            Up.Where(New AccesoDatos.TField("Bodega_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Bodega_id))
            Up.Where(New AccesoDatos.TField("Conteo_Tipo"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Tipo))
            Up.Where(New AccesoDatos.TField("Conteo_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Conteo_id))
            Up.Where(New AccesoDatos.TField("Articulo_id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_ColsDetalle.Articulo_id))

            If Up.Execute() Then
                ' Zero affected rows means the article has no detail row in this count. That case
                ' returns False with a fixed message and, unlike an execution error, is not passed
                ' to Save_Msg.
                If Up.RowAfected > 0 Then
                    Return True
                Else
                    _MsgError = "El artículo no pertenece al conteo"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Up.MSG_Error, "Modify_Detail_Mas_Uno")
                _MsgError = Up.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies a physical count described by pXml. DeterminaValores_XML fills the local values, and
    ''' the branch and article values are comma-separated lists. Each branch entry must convert with
    ''' CInt, or the whole operation is rolled back.
    ''' </summary>
    Public Function Toma_Fisica(pXml As String) As Boolean
        Dim v_Empresa As Integer
        Dim v_Sucursal As String
        Dim v_Sucursal_Individual As String
        Dim v_Bodega As Integer
        Dim v_Linea As Integer
        Dim v_Subcategoria As Integer
        Dim v_Grupo As Integer
        Dim v_Categoria As Integer
        Dim v_Articulo As String
        Dim v_Marca As Long
        Dim v_Existencia As Long
        Dim v_Fecha_Toma_Fisica As String
        Dim v_Tipo As Integer
        Dim v_EsBolsa As Boolean
        Dim v_Numero_Octavillo As String

        Try
            v_Sucursal = ""
            v_Articulo = ""
            v_Fecha_Toma_Fisica = ""
            v_Numero_Octavillo = "0"
            Dim artC As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
            ' The transaction starts before the XML is parsed and validated. Because of this, a
            ' parse failure or the missing branch or company checks below also go through the
            ' RollBack in the Catch.
            _Transaccion.BeginTransaction()
            If Not DeterminaValores_XML(pXml, v_Empresa, v_Sucursal, v_Bodega, v_Linea, v_Subcategoria, v_Grupo, v_Categoria, v_Articulo, v_Marca, v_Existencia, v_Fecha_Toma_Fisica, v_Tipo, v_EsBolsa, v_Numero_Octavillo) Then Throw New Exception(_MsgError)

            If v_Sucursal = "" Then Throw New Exception("Sucursales no seleccionadas")
            If v_Empresa <= 0 Then Throw New Exception("Empresa no seleccionadas")


            ' Inserts one header per branch, with type 0, Conteo_id 0, state "GU", apply date
            ' 1900-01-01, apply user 0, and the parsed Tipo_TF. For example, "3,7" inserts headers
            ' for branches 3 and 7 with the same warehouse.
            For Each v_Sucursal_Individual In v_Sucursal.Split(",")
                _Cols.Emp_id = v_Empresa
                _Cols.Suc_id = CInt(v_Sucursal_Individual)
                _Cols.Bodega_id = v_Bodega
                _Cols.Tipo = 0
                _Cols.Conteo_id = 0
                _Cols.Fecha_Inicio = Now
                _Cols.Fecha = Now
                _Cols.Estado = "GU"
                _Cols.Fecha_Aplica = CDate("1900-01-01")
                _Cols.Usuario_Aplica = 0
                _Cols.Tipo_TF = v_Tipo
                If Not Insert() Then Throw New Exception(_MsgError)

            Next

            If v_Articulo <> "" Then
                ' v_Articulo serves as both the list and the loop variable. For Each evaluates
                ' Split once before the loop starts, so replacing v_Articulo with its equivalent
                ' inside the loop does not disturb the iteration. For example, articles "A1,B2"
                ' with branches "3,7" give four Toma_Fisica_Ejecuta calls.
                For Each v_Articulo In v_Articulo.Split(",")
                    v_Articulo = artC.Determina_Equivalente(v_Empresa, v_Articulo)

                    For Each v_Sucursal_Individual In v_Sucursal.Split(",")
                        If Not Toma_Fisica_Ejecuta(v_Empresa, CInt(v_Sucursal_Individual), v_Bodega, v_Linea, v_Subcategoria, v_Grupo, v_Categoria, v_Articulo, v_Marca, v_Existencia, v_Fecha_Toma_Fisica, v_EsBolsa, v_Numero_Octavillo) Then Throw New Exception(_MsgError)

                    Next
                Next
            Else

                ' With no article list, Toma_Fisica_Ejecuta is called once per branch with the
                ' empty article code and the other parsed values.
                For Each v_Sucursal_Individual In v_Sucursal.Split(",")
                    If Not Toma_Fisica_Ejecuta(v_Empresa, CInt(v_Sucursal_Individual), v_Bodega, v_Linea, v_Subcategoria, v_Grupo, v_Categoria, v_Articulo, v_Marca, v_Existencia, v_Fecha_Toma_Fisica, v_EsBolsa, v_Numero_Octavillo) Then Throw New Exception(_MsgError)

                Next
            End If

            ' Commit is reached only after every header insert and every execution has succeeded.
            ' Any failure rolls back all of it, including headers already inserted for other
            ' branches.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
