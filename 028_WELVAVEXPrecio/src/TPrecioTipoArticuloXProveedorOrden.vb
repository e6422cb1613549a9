' Keeps an ordered list of suppliers for each company and article type in the table
' Precio_Tipo_Articulo_X_Proveedor_Orden, where Articulo_Proveedor_Orden is each supplier's rank.
' The record in Col is shared state: it supplies the keys for the single-row methods and receives
' loaded keys, so callers set Emp_Id, Tipo_Articulo_Id and, where needed, Prov_Id before calling.
' Insert_unitario appends a supplier at the next rank. Subir_Nivel and Bajar_Nivel swap the
' current supplier with its neighbour through ListKeyXOrden and Modificar_Orden, and
' Eliminar_Unitario and Modify_Unitario rewrite ranks from a DataSet the caller builds. Most
' failures are logged, copied to _MsgError and reported as False, 0 or a blank record, but
' GetNext_Identity_Unitario throws instead.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TPrecioTipoArticuloXProveedorOrden
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Its Emp_Id and Tipo_Articulo_Id scope most queries here, and Subir_Nivel and
    ''' Bajar_Nivel briefly replace it during a lookup.
    ''' </summary>
    Private _Cols As New TRegPrecioTipoArticuloXProveedorOrden

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegPrecioTipoArticuloXProveedorOrden
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioTipoArticuloXProveedorOrden)
            _Cols = Value
        End Set
    End Property

#Region " Funciones "
    ''' <summary>
    ''' Next rank for the company and type in Col is the highest rank plus one. Example: ranks 1, 2
    ''' and 3 give 4. No rows yields 1.
    ''' </summary>
    Public Function GetNext_Identity_Unitario() As Long
        ' This method throws on a failed query instead of returning a flag; when it is called from
        ' Insert_unitario, that method's Try turns the exception into False.
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Articulo_Proveedor_Orden"), "Maximo"))
        SQL.From(New TFrom("Precio_Tipo_Articulo_X_Proveedor_Orden", "A"))
        SQL.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_Id))
        SQL.Where(New TField("A", "Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))

        If SQL.Open Then
            ' MAX over no rows still returns one row holding NULL, so the check is on the value
            ' and not on the row count.
            If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(SQL.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Inserts Col's company, type and supplier at a computed rank and ignores
    ''' Col.Articulo_Proveedor_Orden. Example: existing ranks 1 and 2 for the type give the new row
    ''' rank 3.
    ''' </summary>
    Public Function Insert_unitario() As Boolean
        Try

            Dim SQL As New TInsert(_Transaccion.Conexion)

            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Tipo_Articulo_Id", New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            ' The rank is computed inside the Try, so a failure in GetNext_Identity_Unitario is
            ' caught below and returns False with nothing inserted.
            SQL.Into("Articulo_Proveedor_Orden", New TValue(GetNext_Identity_Unitario))
            SQL.Into("Articulo_Proveedor_Fecha_Modificacion", New TValue(Now))

            If SQL.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If


        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one supplier by its full key, then writes the ranks supplied in pDs to renumber the
    ''' remaining rows. Each row of pDs.Tables(0) needs Articulo_Proveedor_Orden, Tipo_Articulo_Id
    ''' and Prov_id columns, while the company always comes from pEmp_Id. An empty table means only
    ''' the delete runs; a failing update stops the loop, and the updates already done remain.
    ''' </summary>
    Public Function Eliminar_Unitario(ByVal pEmp_Id As Integer, ByVal pTipoArticulo_id As Long, ByVal pProv_id As Integer, ByVal pDs As DataSet) As Boolean
        Try
            Dim sql As New TDelete(_Transaccion.Conexion)
            sql.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            sql.Where(New TField("Emp_id"), , New TValue(pEmp_Id))
            sql.Where(New TField("Tipo_Articulo_Id"), , New TValue(pTipoArticulo_id))
            sql.Where(New TField("Prov_id"), , New TValue(pProv_id))

            ' Ranks are rewritten only after the delete has succeeded.
            If sql.Execute Then
                Dim Up As New TUpdate(_Transaccion.Conexion)

                For Each Dw As DataRow In pDs.Tables(0).Rows
                    ' Up is reused for every row, so Clear drops the previous row's values and
                    ' filters before they are rebuilt.
                    Up.Clear()
                    Up.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
                    Up.SetValue("Articulo_Proveedor_Orden", New TValue(Dw("Articulo_Proveedor_Orden")))
                    Up.SetValue("Articulo_Proveedor_Fecha_Modificacion", New TValue(Now))
                    Up.Where(New TField("Emp_id"), , New TValue(pEmp_Id))
                    Up.Where(New TField("Tipo_Articulo_Id"), , New TValue(Dw("Tipo_Articulo_Id")))
                    Up.Where(New TField("Prov_id"), , New TValue(Dw("Prov_id")))

                    If Not Up.Execute Then
                        MENSAJES.Metodos.Save_Msg(Me, Up.MSG_Error, "Modificar")
                        _MsgError = Up.MSG_Error
                        Return False
                    End If
                Next

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Remove")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes each pDs row's rank to the row of company pEmp_Id that matches the row's type and
    ''' supplier. Unlike Eliminar_Unitario, it leaves the modification date unchanged. The loop
    ''' stops at the first failed update.
    ''' </summary>
    Public Function Modify_Unitario(ByVal pEmp_Id As Integer, ByVal pDs As DataSet) As Boolean
        Try
            Dim Up As New TUpdate(_Transaccion.Conexion)
            For Each Dw As DataRow In pDs.Tables(0).Rows
                Up.Clear()
                Up.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
                Up.SetValue("Articulo_Proveedor_Orden", New TValue(Dw("Articulo_Proveedor_Orden")))
                Up.Where(New TField("Emp_id"), , New TValue(pEmp_Id))
                Up.Where(New TField("Tipo_Articulo_Id"), , New TValue(Dw("Tipo_Articulo_Id")))
                Up.Where(New TField("Prov_Id"), , New TValue(Dw("Prov_Id")))

                If Not Up.Execute Then
                    MENSAJES.Metodos.Save_Msg(Me, Up.MSG_Error, "Modificar")
                    _MsgError = Up.MSG_Error
                    Return False
                End If
            Next

            Return True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos Generador"
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Agrega un nuevo registro a la Base de Datos
    ''' </summary>
    ''' <returns>True o False si se pudo agregar el registro</returns>
    ''' --------------------------------------------------------------
    Public Overrides Function Insert() As Boolean
        ' Unlike Insert_unitario, this stores the rank already set in
        ' Col.Articulo_Proveedor_Orden, so the caller chooses it.
        Try

            Dim SQL As New TInsert(_Transaccion.Conexion)

            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Tipo_Articulo_Id", New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            SQL.Into("Articulo_Proveedor_Orden", New TValue(_Cols.Articulo_Proveedor_Orden))
            SQL.Into("Articulo_Proveedor_Fecha_Modificacion", New TValue(Now))

            If SQL.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If


        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Modifica el registro actual
    ''' </summary>
    ''' <returns>True o False si se pudo modificar el registro</returns>
    ''' --------------------------------------------------------------
    Public Overrides Function Modify() As Boolean
        Try

            ' Only this method opens its own transaction. A failed update is raised as an
            ' exception so that the catch block rolls the transaction back.
            _Transaccion.BeginTransaction()
            Dim SQL As New TUpdate(_Transaccion.Conexion)
            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"

            ' Only the rank changes. The three key columns select the row, and the modification
            ' date is left alone.
            SQL.SetValue("Articulo_Proveedor_Orden", New TValue(_Cols.Articulo_Proveedor_Orden))

            SQL.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Where(New TField("Prov_Id"), , New TValue(_Cols.Prov_Id))

            If Not SQL.Execute() Then Throw New System.Exception(SQL.MSG_Error)

            _Transaccion.Commit()
            Return True

        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Remove el registro activo
    ''' </summary>
    ''' <returns>True o False si se pudo remover el registro</returns>
    ''' --------------------------------------------------------------
    Public Overrides Function Remove() As Boolean
        Try
            Dim SQL As New TDelete(_Transaccion.Conexion)
            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            ' Filters on company and type only, so every supplier row of that type is deleted,
            ' whatever Col.Prov_Id holds.
            SQL.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))

            If SQL.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "Remove")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un registro de la Base de Datos a partir de sus Claves
    ''' </summary>
    ''' <returns>True o False si se pudo obtener el registro</returns>
    ''' --------------------------------------------------------------
    Public Overrides Function ListKey() As Boolean
        ' Only the three key columns are read, so Record_Load can fill nothing but the keys into
        ' Col.
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Tipo_Articulo_Id"))
            SQL.Selected(New TField("A", "Prov_Id"))

            SQL.From(New TFrom("Precio_Tipo_Articulo_X_Proveedor_Orden", "A"))
            SQL.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Where(New TField("A", "Prov_Id"), , New TValue(_Cols.Prov_Id))

            ' A failed query leaves Col and _Eof as they were; only an empty result resets Col and
            ' sets the "No hay datos" message.
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ListKey")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Devuelve un conjunto de resultados de la Base de Datos
    ''' </summary>
    ''' <returns>True o False si se pudo obtener el conjunto de resultados</returns>
    ''' --------------------------------------------------------------
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim SQL As New TQuery(_Transaccion.Conexion)

            ' The aliases Orden, Id, Nombre and Tipo are the column names that callers read from
            ' the loaded table.
            SQL.Selected(New TField("A", "Articulo_Proveedor_Orden", "Orden"))
            SQL.Selected(New TField("A", "Prov_id", "Id"))
            SQL.Selected(New TField("B", "Prov_Nombre", "Nombre"))
            SQL.Selected(New TField("A", "Tipo_Articulo_Id", "Tipo"))

            SQL.From(New TFrom("Precio_Tipo_Articulo_X_Proveedor_Orden", "A"))
            SQL.From(New TFrom("Proveedor", "B"))

            ' These two equality filters join Proveedor, so a ranked supplier with no matching
            ' Proveedor row is left out of the list.
            SQL.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Prov_Id"), , New TField("A", "Prov_Id"))

            SQL.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            SQL.Where(New TField("A", "Tipo_Articulo_id"), , New TValue(Param.TipoArticulo))

            ' Rows come back in rank order, which is the order that Subir_Nivel and Bajar_Nivel
            ' keep consistent.
            SQL.OrdenBy(New TField("A", "Articulo_Proveedor_Orden"))

            If SQL.Open Then
                ' An empty result still returns True, and callers test the Eof flag. Col is reset
                ' because a list has no single current record.
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the highest rank for the company and type, with ISNULL turning no rows into 0.
    ''' Example: ranks 1 to 4 give 4, and no rows give 0. A failed query also returns 0, so a result
    ''' of 0 alone does not show whether rows exist.
    ''' </summary>
    Public Function UltimoOrden(ByVal pEmp_Id As Integer, ByVal pTipo_Articulo_Id As Integer) As Integer
        Try

            Dim SQL As New TQuery(_Transaccion.Conexion)

            SQL.Selected(New TIsNull(New TMax(New TField("", "Articulo_Proveedor_Orden"), ""), New TValue(0), "Orden"))
            SQL.From(New TFrom("Precio_Tipo_Articulo_X_Proveedor_Orden", "A"))
            SQL.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))
            SQL.Where(New TField("A", "Tipo_Articulo_id"), , New TValue(pTipo_Articulo_Id))


            If SQL.Open Then
                _Eof = (SQL.RowCount <= 0)
                Clear()
                Return CInt(SQL.Data.Rows(0).Item("Orden"))
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return 0
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Finds the supplier that holds rank pOrden within Col's company and type. Resp gets only
    ''' Prov_Id and Tipo_Articulo_Id and comes back blank when nothing matches or the query fails.
    ''' Callers therefore read _Eof, which this method sets to False on a hit and to True on no
    ''' rows, and leaves unchanged on a failed query.
    ''' </summary>
    Public Function ListKeyXOrden(ByVal pOrden As Integer) As TRegPrecioTipoArticuloXProveedorOrden
        Dim Resp As New TRegPrecioTipoArticuloXProveedorOrden
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Prov_Id"))
            SQL.Selected(New TField("A", "Tipo_Articulo_Id"))
            SQL.Selected(New TField("A", "Articulo_Proveedor_Orden"))
            SQL.From(New TFrom("Precio_Tipo_Articulo_X_Proveedor_Orden", "A"))
            SQL.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Where(New TField("A", "Articulo_Proveedor_Orden"), , New TValue(pOrden))

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    ' The found row fills only Resp; Col is not loaded from it.
                    With _Data.Tables(0).Rows(0)
                        Resp.Prov_Id = .Item("Prov_Id")
                        Resp.Tipo_Articulo_Id = .Item("Tipo_Articulo_Id")
                    End With
                    Return Resp
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return Resp
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ListKeyXOrden")
                _MsgError = SQL.MSG_Error
                Return Resp
            End If
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Resp
        End Try
    End Function

    ''' <summary>
    ''' Moves Col's supplier one rank up by swapping ranks with the supplier at rank minus one.
    ''' Example: Col is at rank 3 and supplier 7 is at rank 2; Col is set to 2, then supplier 7 is
    ''' set to 3. At rank 1 the lookup for rank 0 finds nothing and the method returns False. Col
    ''' must hold the supplier's key and its current rank.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Try

            Dim OldID As Integer = _Cols.Articulo_Proveedor_Orden
            Dim NewID As Integer = OldID - 1
            Dim Actual As TRegPrecioTipoArticuloXProveedorOrden = _Cols
            ' ListKeyXOrden resets Col when no row matches. The search therefore runs on a
            ' throwaway record carrying only the company and type, and the original record is
            ' restored right after.
            _Cols = New TRegPrecioTipoArticuloXProveedorOrden With {.Emp_Id = Actual.Emp_Id, .Tipo_Articulo_Id = Actual.Tipo_Articulo_Id}
            ' Preset to True so that a failed lookup, which leaves _Eof untouched, is treated as a
            ' missing neighbour.
            _Eof = True
            Dim MC_Old As TRegPrecioTipoArticuloXProveedorOrden = ListKeyXOrden(NewID)
            _Cols = Actual
            If _Eof Then Throw New System.Exception(_MsgError)

            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            SQL.SetValue("Articulo_Proveedor_Orden", New TValue(NewID))
            ' The timestamp is passed as a field expression, so the database's Getdate() supplies
            ' it, whereas the insert methods pass the client's Now.
            SQL.SetValue("Articulo_Proveedor_Fecha_Modificacion", New TField("Getdate()"))
            SQL.Where(New TField("Prov_Id"), , New TValue(_Cols.Prov_Id))
            SQL.Where(New TField("Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

            If Not SQL.Execute Then Throw New System.Exception(SQL.MSG_Error)

            ' The current row is moved first. The neighbour is then found by its Prov_Id, not by
            ' rank, so the second update is not confused while both rows share NewID.
            If Not Modificar_Orden(OldID, MC_Old) Then Throw New System.Exception(_MsgError)

            Return True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Subir_Nivel in the downward direction by swapping with the supplier at rank plus
    ''' one. Example: Col at rank 2 and supplier 5 at rank 3 end at ranks 3 and 2. On the last rank
    ''' no neighbour exists, so False is returned.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Try

            Dim OldID As Integer = _Cols.Articulo_Proveedor_Orden
            Dim NewID As Integer = OldID + 1
            Dim Actual As TRegPrecioTipoArticuloXProveedorOrden = _Cols
            ' Uses the same throwaway record as Subir_Nivel, so Col survives the reset that a
            ' failed lookup performs.
            _Cols = New TRegPrecioTipoArticuloXProveedorOrden With {.Emp_Id = Actual.Emp_Id, .Tipo_Articulo_Id = Actual.Tipo_Articulo_Id}
            _Eof = True
            Dim MC_OLD As TRegPrecioTipoArticuloXProveedorOrden = ListKeyXOrden(NewID)
            MC_OLD = ListKeyXOrden(NewID)
            _Cols = Actual
            If _Eof Then Throw New System.Exception(_MsgError)

            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            SQL.SetValue("Articulo_Proveedor_Orden", New TValue(NewID))
            SQL.SetValue("Articulo_Proveedor_Fecha_Modificacion", New TField("Getdate()"))
            SQL.Where(New TField("Prov_Id"), , New TValue(_Cols.Prov_Id))
            SQL.Where(New TField("Tipo_Articulo_Id"), , New TValue(_Cols.Tipo_Articulo_Id))
            SQL.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

            If Not SQL.Execute Then Throw New System.Exception(SQL.MSG_Error)

            If Not Modificar_Orden(OldID, MC_OLD) Then Throw New System.Exception(_MsgError)

            Return True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the supplier in pId the rank pOrdenActual, which completes a swap. The supplier and
    ''' type come from pId but the company comes from Col, so Col must already be restored when this
    ''' runs, as both callers ensure.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pOrdenActual As Integer, ByVal pId As TRegPrecioTipoArticuloXProveedorOrden) As Boolean
        Try

            Dim SQL As New TUpdate(_Transaccion.Conexion)

            SQL.Table = "Precio_Tipo_Articulo_X_Proveedor_Orden"
            SQL.SetValue("Articulo_Proveedor_Orden", New TValue(pOrdenActual))
            SQL.SetValue("Articulo_Proveedor_Fecha_Modificacion", New TField("Getdate()"))
            SQL.Where(New TField("Prov_Id"), , New TValue(pId.Prov_Id))
            SQL.Where(New TField("Tipo_Articulo_Id"), , New TValue(pId.Tipo_Articulo_Id))
            SQL.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))

            If Not SQL.Execute Then Throw New System.Exception(SQL.MSG_Error)

            Return True
        Catch ex As System.Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the key columns of the first loaded row into Col after resetting it. ListKey calls
    ''' this only once a row exists, so Rows(0) is present.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Articulo_Id = .Item("Tipo_Articulo_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1; the actual ranks are computed by GetNext_Identity_Unitario for
    ''' Insert_unitario.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
