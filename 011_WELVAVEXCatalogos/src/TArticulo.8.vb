' Part of the TArticulo table manager that bulk-updates warranty fields on articles, reads the
' next counter value, checks that an article exists and loads article lists for a physical stock
' count. Each method builds a TUpdate or TQuery on the shared transaction connection, always
' filtering by company. Optional filters are added only when their parameter is set. Article ids
' are passed through Determina_Equivalente before they are used as filters. Failures are caught,
' logged through Save_Msg and copied to _MsgError, and the method returns False instead of
' throwing; loaded rows replace the contents of _Data and reset _Cols.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Torverix.Windows.Forms
Imports System.Math
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Precio


Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' The sign of pProv_Id picks the mode. Negative (for example -1) sets Articulo_Tiempo_Garantia
    ''' on Articulo directly. Zero or positive sets Articulo_Datos_Garantia, and only for articles
    ''' that have a row in Articulo_x_Proveedor for that provider. The new value and the company,
    ''' category and subcategory filters come from _Cols, so _Cols must be filled before the call.
    ''' </summary>
    Public Function Actualizar_Dias_Garantia(pProv_Id As Integer, pArticulo1_Id As String, pArticulo2_Id As String) As Boolean

        Try

            Dim mTUpdate As New TUpdate(Me._Transaccion.Conexion)

            If pProv_Id < 0 Then

                mTUpdate.Table = "Articulo"
                mTUpdate.SetValue("Articulo_Tiempo_Garantia", New TValue(Me._Cols.Tiempo_Garantia))
                mTUpdate.Where(New TField("Emp_Id"), ,
                                           New TValue(Me._Cols.Emp_Id))
                ' A category or subcategory of 0 or less adds no filter, so the update spans every
                ' category or subcategory of the company.
                If Me._Cols.Categoria_Id > 0 Then
                    mTUpdate.Where(New TField("Categoria_Id"), ,
                                           New TValue(Me._Cols.Categoria_Id))
                End If
                If Me._Cols.SubCategoria_Id > 0 Then
                    mTUpdate.Where(New TField("Subcategoria_Id"), ,
                                           New TValue(Me._Cols.SubCategoria_Id))
                End If

                ' The article filter is added only when both bounds are non-empty; if either is
                ' empty, every article matching the other filters is updated. Unequal bounds form
                ' an inclusive range compared as text, so with "A100" and "A200" an id such as
                ' "A15" also falls inside.
                If pArticulo1_Id <> "" And pArticulo2_Id <> "" Then

                    If pArticulo1_Id = pArticulo2_Id Then
                        mTUpdate.Where(New TField("Articulo_Id"), ,
                                               New TValue(pArticulo1_Id))
                    Else
                        mTUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.MayorOIgual,
                                                   New TValue(pArticulo1_Id))
                        mTUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.MenorOIgual,
                                                   New TValue(pArticulo2_Id))
                    End If

                End If

            Else

                mTUpdate.Table = "Articulo"
                mTUpdate.SetValue("Articulo_Datos_Garantia", New TValue(Me._Cols.Datos_Garantia))

                ' Aliasing Articulo as A and adding Articulo_x_Proveedor as B lets the update
                ' filter on the provider table while still writing to Articulo.
                mTUpdate.From(New TFrom("Articulo", "A", True))
                mTUpdate.From(New TFrom("Articulo_x_Proveedor", "B", True))

                mTUpdate.Where(New TField("A", "Emp_Id"), ,
                                           New TValue(Me._Cols.Emp_Id))
                If Me._Cols.Categoria_Id > 0 Then
                    mTUpdate.Where(New TField("A", "Categoria_Id"), ,
                                           New TValue(Me._Cols.Categoria_Id))
                End If
                If Me._Cols.SubCategoria_Id > 0 Then
                    mTUpdate.Where(New TField("A", "Subcategoria_Id"), ,
                                           New TValue(Me._Cols.SubCategoria_Id))
                End If

                If pArticulo1_Id <> "" And pArticulo2_Id <> "" Then

                    If pArticulo1_Id = pArticulo2_Id Then
                        mTUpdate.Where(New TField("A", "Articulo_Id"), ,
                                               New TValue(pArticulo1_Id))
                    Else
                        mTUpdate.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.MayorOIgual,
                                                   New TValue(pArticulo1_Id))
                        mTUpdate.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.MenorOIgual,
                                                   New TValue(pArticulo2_Id))
                    End If

                End If

                ' These conditions tie each B row to its A row by company and article and restrict
                ' B to the given provider; without them the provider rows would not be matched to
                ' their articles.
                mTUpdate.Where(New TField("B", "Emp_Id"), ,
                                             New TField("A", "Emp_Id"))

                mTUpdate.Where(New TField("B", "Prov_Id"), ,
                                            New TValue(pProv_Id))

                mTUpdate.Where(New TField("B", "Articulo_Id"), ,
                                    New TField("A", "Articulo_Id"))

            End If

            ' A failed Execute is logged with this method's name as context, while exceptions
            ' below use ex.Source instead.
            If mTUpdate.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, mTUpdate.MSG_Error, "Actualizar_Dias_Garantia")
                Me._MsgError = mTUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Stores in _Siguiente_Codigo the value returned by ContadorSucursal_Sig for the company in
    ''' _Cols, with 0 and pNombre as the other arguments. It returns True unless that call throws.
    ''' </summary>
    Public Function Obtener_Siguiente_Codigo(pNombre As String) As Boolean

        Try

            Me._Siguiente_Codigo = Me.ContadorSucursal_Sig(_Cols.Emp_Id, 0, pNombre)

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function ArticuloEnBD() As Boolean
        ' Cleared first so that a True result always leaves _MsgError empty.
        Me._MsgError = ""

        Try

            Dim mTQuery As New TQuery(Me._Transaccion.Conexion)

            mTQuery.Selected(New TAsterisco())

            mTQuery.From(New TFrom("Articulo", "A", True))
            mTQuery.Where(New TField("A", "Emp_Id"), , New TValue(Me._Cols.Emp_Id))
            ' Writes the resolved id back into _Cols.Articulo_Id, so the caller sees it after the
            ' call even when no row is found.
            Me._Cols.Articulo_Id = Determina_Equivalente(Me._Cols.Emp_Id, Me._Cols.Articulo_Id)
            mTQuery.Where(New TField("A", "Articulo_Id"), , New TValue(Me._Cols.Articulo_Id))

            If mTQuery.Open() Then

                If mTQuery.RowCount > 0 Then

                    Return True

                Else

                    Me._MsgError = "No hay datos"
                    Return False

                End If

            Else

                ' An Open failure is thrown so that the catch below logs it and returns False, the
                ' same as any other error.
                Throw New Exception(mTQuery.MSG_Error)

            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads id, name, main code and unit factor of the company's articles, ordered by name, into
    ''' _Data for a stock count. Zero rows still returns True with _Eof set, so callers must check
    ''' _Eof for emptiness.
    ''' </summary>
    Public Function List_TomaFisica(Param As ParamFilter) As Boolean
        Dim bRes As Boolean = True

        Dim sArt_Id As String = ""

        Try

            Dim mTQuery As New TQuery(Me._Transaccion.Conexion)
            mTQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            mTQuery.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            mTQuery.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
            mTQuery.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
            mTQuery.From(New TFrom("Articulo", "A", True))

            If Param.Filtrar_Servicio_Externo Then
                mTQuery.Where(New TField("A", "Articulo_Servicio_Externo"), , New TValue(False))
            End If

            ' With IncluirUbicacion, the join to Articulo_X_Bodega keeps only articles that have a
            ' row for the given branch and warehouse.
            If Param.IncluirUbicacion Then
                mTQuery.From(New TFrom("Articulo_X_Bodega", "B", True))
                mTQuery.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                mTQuery.Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
                mTQuery.Where(New TField("B", "Suc_Id"), , New TValue(Param.Sucursal))
                mTQuery.Where(New TField("B", "Bodega_Id"), , New TValue(Param.Bodega))
                ' Each axis range applies only when both its start and end are non-zero, and it is
                ' inclusive. PosicionX 3 with PosicionXFin 0 adds no X filter; 3 and 7 keep
                ' positions 3 through 7.
                If Param.PosicionX <> 0 And Param.PosicionXFin <> 0 Then
                    mTQuery.Where(New TField("B", "AxB_Posicion_A1_id"), OperadoresFiltros.MayorOIgual, New TValue(Param.PosicionX))
                    mTQuery.Where(New TField("B", "AxB_Posicion_A1_id"), OperadoresFiltros.MenorOIgual, New TValue(Param.PosicionXFin))
                End If
                If Param.PosicionY <> 0 And Param.PosicionYFin <> 0 Then
                    mTQuery.Where(New TField("B", "AxB_Posicion_A2_id"), OperadoresFiltros.MayorOIgual, New TValue(Param.PosicionY))
                    mTQuery.Where(New TField("B", "AxB_Posicion_A2_id"), OperadoresFiltros.MenorOIgual, New TValue(Param.PosicionYFin))
                End If

                If Param.PosicionZ <> 0 And Param.PosicionZFin <> 0 Then
                    mTQuery.Where(New TField("B", "AxB_Posicion_A3_id"), OperadoresFiltros.MayorOIgual, New TValue(Param.PosicionZ))
                    mTQuery.Where(New TField("B", "AxB_Posicion_A3_id"), OperadoresFiltros.MenorOIgual, New TValue(Param.PosicionZFin))
                End If
            End If

            mTQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            ' Unless children are requested, only rows with an empty Articulo_Codigo_Padre are
            ' kept.
            If Not (Param.TipoElemento = Incluir_Hijos) Then
                mTQuery.Where(New TField("Articulo_Codigo_Padre"), , New TValue(""))
            End If

            ' For a reference search, an id changed by Determina_Equivalente is matched exactly;
            ' an unchanged one is matched with the Parecido operator on the typed text. A name
            ' search uses Parecido on the name, and any other TipoFiltro adds no text filter.
            If Param.TipoFiltro = TParam.Referencia Then
                sArt_Id = Determina_Equivalente(Param.Empresa, Param.Articulo)
                If sArt_Id <> Param.Articulo Then
                    mTQuery.Where(New TField("A", "Articulo_ID"), , New TValue(sArt_Id))
                Else
                    mTQuery.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                End If
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                mTQuery.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            mTQuery.OrdenBy("A", "Articulo_Nombre")

            If mTQuery.Open() Then
                ' The previous contents are cleared before the new table is added, and _Cols is
                ' reset for the new rows.
                Me._Eof = Not (mTQuery.RowCount > 0)
                Me.Clear()
                Me._Data.Tables.Add(mTQuery.Data)
                Me._MsgError = ""
                _Cols.Initialize()
                bRes = True
            Else
                MENSAJES.Metodos.Save_Msg(Me, mTQuery.MSG_Error, "TomaFisica")
                Me._MsgError = mTQuery.MSG_Error
                bRes = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Loads one article with its branch status and its warehouse stock and active flag, through
    ''' inner joins from Articulo to Articulo_x_Sucursal to Articulo_X_Bodega. Unlike
    ''' List_TomaFisica, zero rows returns False and leaves the earlier _Data in place.
    ''' </summary>
    Public Function ListKey_TomaFisica(Param As ParamFilter) As Boolean
        Dim bRes As Boolean = False

        Dim sArt_Id As String = ""

        Try

            Dim oJb_Suc As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
            With oJb_Suc
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), , New TValue(Param.Sucursal))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
            End With

            Dim oJb_Bodega As New TJoin(TTipoJoin.Inner, "Articulo_X_Bodega", "C", True)
            With oJb_Bodega
                ' The warehouse row is joined to the branch row's company and branch, so only the
                ' warehouse of the requested branch can match.
                .Where(New TField("C", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("C", "Bodega_Id"), , New TValue(Param.Bodega))
                .Where(New TField("C", "Articulo_Id"), , New TField("B", "Articulo_Id"))
            End With

            Dim mTQuery As New TQuery(Me._Transaccion.Conexion)
            mTQuery.Selected(New TField("A", "Emp_Id"))
            mTQuery.Selected(New TField("A", "Articulo_Id"))
            mTQuery.Selected(New TField("A", "Articulo_Nombre"))
            mTQuery.Selected(New TField("A", "Articulo_Nombre_Corto"))
            mTQuery.Selected(New TField("B", "AxS_Activo_Venta"))
            mTQuery.Selected(New TField("C", "AxB_Existencia"))
            mTQuery.Selected(New TField("C", "AxB_Activo"))
            mTQuery.From(New TFrom("Articulo", "A", True))
            mTQuery.From(oJb_Suc)
            mTQuery.From(oJb_Bodega)

            mTQuery.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            ' The resolved id replaces Param.Articulo before it is used as an exact filter.
            Param.Articulo = Determina_Equivalente(Param.Empresa, Param.Articulo)
            mTQuery.Where(New TField("A", "Articulo_Id"), , New TValue(Param.Articulo))

            If Param.IncluirUbicacion Then
                Dim PosicionX As Integer = 0
                Dim PosicionY As Integer = 0
                Dim PosicionZ As Integer = 0
                Dim Where1 As TWhere = Nothing
                Dim Where2 As TWhere = Nothing
                Dim Where3 As TWhere = Nothing
                Dim Primer_Or As Boolean = True

                ' Ubicaciones holds entries separated by "|", each written as "x,y,z", where -1
                ' leaves that axis out. "1,2,-1" produces the A1 and A2 conditions; "-1,-1,5"
                ' produces only A3. A non-numeric part or an entry with fewer than three parts
                ' throws, which the catch turns into a False result.
                For Each ubic As String In Param.Ubicaciones.Split("|"c)
                    PosicionX = CInt(ubic.Split(","c).GetValue(0))
                    PosicionY = CInt(ubic.Split(","c).GetValue(1))
                    PosicionZ = CInt(ubic.Split(","c).GetValue(2))

                    If PosicionX <> -1 Then
                        Where1 = New TWhere(New TField("C", "AxB_Posicion_A1_id"), , New TValue(PosicionX))
                    Else
                        Where1 = Nothing
                    End If

                    If PosicionY <> -1 Then
                        Where2 = New TWhere(New TField("C", "AxB_Posicion_A2_id"), , New TValue(PosicionY))
                    Else
                        Where2 = Nothing
                    End If

                    If PosicionZ <> -1 Then
                        Where3 = New TWhere(New TField("C", "AxB_Posicion_A3_id"), , New TValue(PosicionZ))
                    Else
                        Where3 = Nothing
                    End If

                    ' The conditions that are present are shifted to the front, so WhereOR gets a
                    ' real condition first whenever any axis is given. An entry of "-1,-1,-1"
                    ' passes only Nothing values.
                    If Not IsNothing(Where1) Then
                        mTQuery.WhereOR(False, Primer_Or, Where1, Where2, Where3)
                    Else
                        If Not IsNothing(Where2) Then
                            mTQuery.WhereOR(False, Primer_Or, Where2, Where3, Nothing)
                        Else
                            mTQuery.WhereOR(False, Primer_Or, Where3, Nothing, Nothing)
                        End If
                    End If
                    ' Primer_Or is True only for the first entry, which lets WhereOR tell the
                    ' opening group from the ones that follow.
                    Primer_Or = False
                Next
            End If

            If mTQuery.Open() Then
                If mTQuery.RowCount > 0 Then
                    ' Inside this branch _Eof always becomes False, because there is at least one
                    ' row.
                    Me._Eof = Not (mTQuery.RowCount > 0)
                    Me.Clear()
                    Me._Data.Tables.Add(mTQuery.Data)
                    Me._MsgError = ""
                    _Cols.Initialize()
                    bRes = True
                Else
                    Me._MsgError = mTQuery.MSG_Error
                    bRes = False
                End If
            Else
                Me._MsgError = mTQuery.MSG_Error
                bRes = False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            bRes = False
        End Try

        Return bRes

    End Function

End Class
