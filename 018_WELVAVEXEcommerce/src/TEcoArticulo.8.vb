' Synchronizes a company's articles in Eco_Articulo from a list of records and lists the newly
' flagged articles sold at a branch. Articulo_InsertaLDCOM first sets every active article of the
' company to state "I", then updates or inserts each record with state "A", so articles missing
' from the list end up inactive. Consultar_Articulos_Nuevos nests one query in another so each
' article appears once, with its top-ranked image. Both methods run on the connection of the
' shared _Transaccion, and on failure they log through Save_Msg, store the message in _MsgError,
' and return False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TEcoArticulo
    Inherits TManagerTable

#Region "Declaraciones"

#End Region

#Region "Funciones y procedimientos"

#Region "Consulta"
   ''' <summary>
   ''' Returns True only when the deactivation and every record's update or insert succeed. It stops
   ''' at the first failing statement, leaving the records before it already written on the
   ''' connection.
   ''' </summary>
   Public Function Articulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticulo As List(Of TRegArticulo)) As Boolean


        Try

            ' A single update object serves the deactivation and every record. It is cleared and
            ' given its table again before each use.
            Dim obj As New TUpdate(_Transaccion.Conexion)
            obj.Clear()

            ' Deactivation runs before the loop so that only articles present in pListaArticulo
            ' are set back to "A" afterwards.
            obj.SetValue("Articulo_Estado", New TValue("I"))
            obj.Table = "Eco_Articulo"
            obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            obj.Where(New TField("Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If obj.Execute() = False Then
                Save_Msg(Me, obj.MSG_Error, "Articulo_InsertaLDCOM")
                _MsgError = obj.MSG_Error
                Return False
            End If
            ' With an empty list, every previously active article of the company stays at "I" and
            ' the method still returns True.
            For Each pReg As TRegArticulo In pListaArticulo

                obj.Clear()
                obj.Table = "Eco_Articulo"
                obj.SetValue("Articulo_Nombre", New TValue(pReg.Nombre))
                obj.SetValue("Articulo_Nombre_Corto", New TValue(pReg.Nombre_Corto))
                obj.SetValue("Categoria_Id", New TValue(pReg.Categoria_Id))
                obj.SetValue("Marca_Id", New TValue(pReg.Marca_Id))
                obj.SetValue("Casa_Id", New TValue(pReg.Casa_Id))

                obj.SetValue("Depto_Id", New TValue(pReg.Depto_Id))
                obj.SetValue("Articulo_Codigo_Principal", New TValue(pReg.Codigo_Principal))
                obj.SetValue("Articulo_Sugerencia", New TValue(pReg.Sugerencia))

                ' Setting the state to "A" here reactivates an existing article that the first
                ' update had just marked "I".
                obj.SetValue("Articulo_Estado", New TValue("A"))
                obj.SetValue("Articulo_Peso_Empaque", New TValue(pReg.Peso_Empaque))

                ' The match is on company and article id only, with no state filter, so a row is
                ' found whatever its current state.
                obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                obj.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pReg.Articulo_Id))

                If obj.Execute() = False Then
                    Save_Msg(Me, obj.MSG_Error, "Modify")
                    _MsgError = obj.MSG_Error
                    Return False
                Else
                    ' Zero affected rows means no row has this company and article id. For
                    ' example, article 15 not yet in the table updates nothing, so it is inserted
                    ' with state "A".
                    If obj.RowAfected = 0 Then

                        '------------------------------------------------------------------------------------
                        Dim objItemInsertA As New TInsert(_Transaccion.Conexion)
                        objItemInsertA.Table = "Eco_Articulo"
                        ' The insert supplies the two key columns, which the update only used as
                        ' filters, along with the same data columns.
                        objItemInsertA.Into("Emp_Id", New TValue(pEmp_Id))
                        objItemInsertA.Into("Articulo_Id", New TValue(pReg.Articulo_Id))
                        objItemInsertA.Into("Articulo_Nombre", New TValue(pReg.Nombre))
                        objItemInsertA.Into("Articulo_Nombre_Corto", New TValue(pReg.Nombre_Corto))
                        objItemInsertA.Into("Categoria_Id", New TValue(pReg.Categoria_Id))
                        objItemInsertA.Into("Marca_Id", New TValue(pReg.Marca_Id))
                        objItemInsertA.Into("Casa_Id", New TValue(pReg.Casa_Id))
                        objItemInsertA.Into("Depto_Id", New TValue(pReg.Depto_Id))
                        objItemInsertA.Into("Articulo_Codigo_Principal", New TValue(pReg.Codigo_Principal))
                        objItemInsertA.Into("Articulo_Sugerencia", New TValue(pReg.Sugerencia))
                        objItemInsertA.Into("Articulo_Estado", New TValue("A"))
                        objItemInsertA.Into("Articulo_Peso_Empaque", New TValue(pReg.Peso_Empaque))

                        If objItemInsertA.Execute() = False Then
                            Save_Msg(Me, objItemInsertA.MSG_Error, "Insert")
                            _MsgError = objItemInsertA.MSG_Error
                            Return False
                        End If
                        '------------------------------------------------------------------------------------
                    End If

                End If


            Next

            Return True
        Catch err As Exception
            Save_Msg(Me, err.Message, err.Source)
            _MsgError = err.Message
            Return False
        End Try

    End Function


   ''' <summary>
   ''' A department, category or subcategory filter is applied only when its argument is above zero,
   ''' so the default 0 means no filter. The company comes from _Cols.Emp_Id, not from a parameter.
   ''' Returns Nothing when the query fails, finds no rows or throws, so callers never receive an
   ''' empty list.
   ''' </summary>
   Public Function Consultar_Articulos_Nuevos(ByVal pSuc_Id As Integer, Optional pDepartamentoId As Integer = 0, Optional ByVal pCategoriaId As Integer = 0, Optional ByVal pSubcategoriaId As Integer = 0) As List(Of TRegEcoArticulo)
        Try
            Dim pLista_retorno As New List(Of TRegEcoArticulo)

            ' Inner join, so an article with no row in Eco_Articulo_Imagenes is left out of the
            ' result.
            Dim objJoinItemImg As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Imagenes", "B", True)
            objJoinItemImg.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            objJoinItemImg.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))


            ' Left join, so an article without a matching category still appears, with null
            ' category columns that are turned into Nothing below.
            Dim objJoinCategoriaItem As New TJoin(TTipoJoin.Left, "Eco_Categoria_Articulo", "C", True)
            objJoinCategoriaItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            objJoinCategoriaItem.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            ' Although this is a left join, the filters on D.Suc_Id and D.AxS_Activo_Venta below
            ' reject rows with no branch match, so only articles listed for pSuc_Id and active for
            ' sale remain.
            Dim objJoinItemxSuc As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "D", True)
            objJoinItemxSuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            objJoinItemxSuc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim objInner As New TQuery(_Transaccion.Conexion)
            With objInner
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Precio_Maximo"))
                .Selected(New TField("D", "AxS_Precio1"))
                .Selected(New TField("C", "Categoria_Id"))
                .Selected(New TField("C", "Categoria_Nombre"))
                .Selected(New TField("A", "SubCategoria_Id"))
                .Selected(New TField("A", "Depto_Id"))
                ' The text after the column name adds a row_number per article, ordering its
                ' images by Imagen_Principal descending. An article with three images whose
                ' principal one has the highest Imagen_Principal gets id 1 on that image's row.
                .Selected(New TField("B", "Imagen_Path, row_number() over( partition by A.Articulo_Id order by B.Imagen_Principal  desc ) id"))

                .From(New TFrom("Eco_Articulo", "A", True))
                .From(objJoinItemImg)
                .From(objJoinCategoriaItem)
                .From(objJoinItemxSuc)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
                .Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))

                'para que muestre solo los articulos que tienen como Nuevo = 1 
                .Where(New TField("A", "Articulo_Nuevo_Eco"), OperadoresFiltros.Igual, New TValue(1))
                ' An article counts as new only while its end date is at or after the current
                ' server time.
                .Where(New TField("A", "Articulo_Nuevo_Eco_FecFinal"), OperadoresFiltros.MayorOIgual, New TField("GETDATE()"))

                .Where(New TField("D", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

                If pDepartamentoId > 0 Then
                    .Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField(pDepartamentoId))
                End If

                If pCategoriaId > 0 Then
                    .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField(pCategoriaId))
                End If

                If pSubcategoriaId > 0 Then
                    .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField(pSubcategoriaId))
                End If


                ' These three conditions are combined with WhereOR. An article flagged to hide
                ' when out of stock passes only when its stock flag is 1, and one whose flag is 0
                ' passes whatever its stock.
                Dim wWhereOculta As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1))   '(A.Articulo_OcultoSinExistencia_Eco=1 
                Dim wWhereExistencia As New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1))           'AND (A.Articulo_Existencia_Eco = 1))
                Dim wWhereNoVisibleSinExistencia As New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0)) 'or (A.Articulo_OcultoSinExistencia_Eco=0)

                .WhereOR(wWhereOculta, wWhereExistencia, True)
                .WhereOR(wWhereNoVisibleSinExistencia, Nothing, False)

            End With

            ' The outer query reads the inner one as the derived table "tmp", because the
            ' row_number alias cannot be filtered in the query that computes it.
            Dim objOuter As New TQuery(_Transaccion.Conexion)
            With objOuter
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Articulo_Precio_Maximo"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "Categoria_Id"))
                .Selected(New TField("tmp", "Categoria_Nombre"))
                .Selected(New TField("tmp", "SubCategoria_Id"))
                .Selected(New TField("tmp", "Depto_Id"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .From(New TFrom(objInner, "tmp"))

                ' Keeping id = 1 leaves one row per article, the one with its top-ranked image.
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
                .OrdenBy(New TField("tmp", "Articulo_Nombre"))
            End With

            ' A failed Open and a result with no rows both give Nothing, not an empty list.
            If objOuter.Open Then
                If objOuter.RowCount > 0 Then
                    For Each rw As DataRow In objOuter.Data.Rows
                        Dim pRegEcoArticulos As New TRegEcoArticulo
                        pRegEcoArticulos.Articulo_Id = rw("Articulo_Id")
                        pRegEcoArticulos.Nombre = rw("Articulo_Nombre")
                        pRegEcoArticulos.Precio1 = rw("AxS_Precio1")
                        pRegEcoArticulos.PrecioMaximo = rw("Articulo_Precio_Maximo")
                        ' The category columns come from the left join and may be null, so DBNull
                        ' becomes Nothing here.
                        pRegEcoArticulos.Categoria_Id = IIf(IsDBNull(rw("Categoria_Id")), Nothing, rw("Categoria_Id"))
                        pRegEcoArticulos.Categoria_Nombre = IIf(IsDBNull(rw("Categoria_Nombre")), Nothing, rw("Categoria_Nombre"))
                        ' Subcategory and department are assigned without a null check. A null
                        ' value fails the assignment, and the Catch then returns Nothing for the
                        ' whole call.
                        pRegEcoArticulos.SubCategoria_Id = rw("SubCategoria_Id")
                        pRegEcoArticulos.Departamento_Id = rw("Depto_Id")
                        ' A null image path or category column becomes Nothing. The other
                        ' columns are assigned as read.
                        pRegEcoArticulos.Imagen = IIf(IsDBNull(rw("Imagen_Path")), Nothing, rw("Imagen_Path"))
                        pLista_retorno.Add(pRegEcoArticulos)
                    Next
                Else
                    pLista_retorno = Nothing
                End If
            Else
                pLista_retorno = Nothing
            End If
            Return pLista_retorno
        Catch ex As Exception
            ' Any exception while building, running or reading the query is logged, stored in
            ' _MsgError and turned into a Nothing result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region


#End Region

End Class
