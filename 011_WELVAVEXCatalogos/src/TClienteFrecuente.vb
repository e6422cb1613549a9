Imports WELVAVEX.AccesoDatos
Imports System.Collections.Generic

Public Class TClienteFrecuente
	Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "Atributos"
	''' <summary>
	''' Current plan record, used in both directions: Insert, Modify, Remove, ListKey,
	''' Articulo_Asociado, RemoveArticulo and Reiniciar_Plan read its Emp_Id and CF_Id, while
	''' Record_Load and several query methods overwrite or reinitialize it.
	''' </summary>
	Private _Cols As AccesoTablas.TRegClienteFrecuente
#End Region

#Region "Propiedades"
	''' <summary>
	''' Callers set the key and field values here before a write or a keyed read. After ListKey or
	''' List_Cliente_Plan succeed, it holds the loaded plan.
	''' </summary>
	Public Property Col() As AccesoTablas.TRegClienteFrecuente
		Get
			Return Me._Cols
		End Get
		Set(ByVal Value As AccesoTablas.TRegClienteFrecuente)
			Me._Cols = Value
		End Set
	End Property
#End Region


#Region "Constructor"


    ''' <summary>
    ''' The connection goes to the base class. _Cols starts as a new record, so methods that read
    ''' keys before any load get a real object rather than Nothing.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        Me._Cols = New AccesoTablas.TRegClienteFrecuente
    End Sub
#End Region


#Region "Metodos"

#Region "Acceso a Datos"

    ''' <summary>
    ''' Inserts one plan row from _Cols under a freshly computed CF_Id. Unlike Modify, it begins no
    ''' transaction here and writes nothing to the linked tables.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Item As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

            ' GetNext_Identity filters on _Cols.Emp_Id, so the company must be set before calling
            ' Insert. The new id is written back into _Cols, so after success the caller can read
            ' the id that was stored. If the id query fails, it throws, and the catch below
            ' returns False.
            Me._Cols.CF_Id = Me.GetNext_Identity()

            Item.Table = "Cliente_Frecuente"
            Item.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            Item.Into("CF_Id", New TValue(Me._Cols.CF_Id))
            Item.Into("CF_Nombre", New TValue(Me._Cols.Nombre))
            Item.Into("CF_Monto_Minimo", New TValue(Me._Cols.Monto_Minimo))
            Item.Into("CF_Punto_Costo", New TValue(Me._Cols.Punto_Costo))
            Item.Into("CF_Punto_Minimo", New TValue(Me._Cols.Punto_Minimo))
            Item.Into("CF_Punto_Valor", New TValue(Me._Cols.Punto_Valor))
            Item.Into("CF_Rebajar", New TValue(Me._Cols.Rebajar))
            Item.Into("CF_Fecha_Inicial", New TValue(Me._Cols.Fecha_Inicial))
            Item.Into("CF_Fecha_Final", New TValue(Me._Cols.Fecha_Final))
            ' The update stamp is taken from Now at insert time rather than from any value in
            ' _Cols.
            Item.Into("CF_Fec_Actualizacion", New TValue(Now))

            If Item.Execute Then
                Return True
            Else
                ' A failed Execute is logged under the name "Insert", and its text is kept in
                ' _MsgError for the caller.
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "Insert")
                Me._MsgError = Item.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Saves every editable plan field from _Cols, then bumps the update stamp on the linked
    ''' branch, article and Canje rows, all inside one transaction.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' One timestamp is captured up front so the plan row and all linked rows end up with
            ' the same CF_Fec_Actualizacion.
            Dim Fecha_Act As DateTime = Now
            Me._Transaccion.BeginTransaction()

            ' The private helpers do not log. They only set _MsgError and return False. Rethrowing
            ' that message sends every failure to the single catch, which logs it once and rolls
            ' back all four updates together.
            If Not Me.Modificar_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' RollBack runs after the message is stored, so _MsgError holds the error text
            ' whatever the rollback does.
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the plan row keyed by _Cols.Emp_Id and _Cols.CF_Id, but only when
    ''' Existen_Referencias finds no linked branch rows.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Item As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            ' Existen_Referencias also returns True when its own query fails, so a failed check
            ' blocks the delete with the same message as real references.
            If Me.Existen_Referencias(Me._Cols.Emp_Id, Me._Cols.CF_Id) Then
                ' This refusal returns False without calling Save_Msg, so it leaves no log entry.
                ' Only _MsgError carries the reason.
                Me._MsgError = "Existen datos Asociados al registro, no se puede eliminar!!"
                Return False
            End If

            Item.Table = "Cliente_Frecuente"
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Not Item.Execute Then
                Throw New Exception(Item.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads exactly one plan by the Emp_Id and CF_Id already in _Cols. It returns True only when a
    ''' row was found and copied into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            '----------------------------------
            Dim Items As New TQuery(Me._Transaccion.Conexion)

            '----------------------------------
            '   Select
            '-----------------------------------
            Items.Selected(New TField("A", "Emp_Id"))
            Items.Selected(New TField("A", "CF_Id"))
            Items.Selected(New TField("A", "CF_Nombre"))
            Items.Selected(New TField("A", "CF_Monto_Minimo"))
            Items.Selected(New TField("A", "CF_Punto_Costo"))
            Items.Selected(New TField("A", "CF_Punto_Minimo"))
            Items.Selected(New TField("A", "CF_Punto_Valor"))
            Items.Selected(New TField("A", "CF_Rebajar"))
            Items.Selected(New TField("A", "CF_Fecha_Inicial"))
            Items.Selected(New TField("A", "CF_Fecha_Final"))

            '-----------------------------------
            '   From 
            '-----------------------------------
            Items.From(New TFrom("Cliente_Frecuente", "A", True))

            '-----------------------------------
            ' Where Principal
            '-----------------------------------
            Items.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Items.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            '-----------------------------------
            ' Open
            '-----------------------------------
            If Items.Open Then
                ' On success, the old _Data is cleared before the new table is added, because
                ' Record_Load reads Tables(0).Rows(0).
                If Items.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Items.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' When no row is found, the method returns False with "No hay datos" and
                    ' reinitializes _Cols. The keys the caller set are therefore not left in _Cols
                    ' afterwards.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Items.MSG_Error, "ListKey")
                Me._MsgError = Items.MSG_Error
                Return False
            End If
            '-----------------------------------
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists plan ids and names for one company, ordered by name, as columns aliased Id and Nombre.
    ''' Unlike ListKey, it returns True even when nothing matches, and _Eof reports emptiness.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)

            Item.Selected(New TField("A", "CF_Id", "Id"))
            Item.Selected(New TField("A", "CF_Nombre", "Nombre"))

            Item.From(New TFrom("Cliente_Frecuente", "A", True))

            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' TipoFiltro chooses the extra condition: Id gives an exact CF_Id match, Nombre gives
            ' a Parecido match on the name, and any other value lists every plan of the company.
            If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                Item.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then

                Item.Where(New TField("A", "CF_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Item.OrdenBy(New TField("A", "CF_Nombre"))

            If Item.Open Then
                ' _Eof is set before Clear so callers can tell an empty result from a failed one.
                ' Both return paths differ in the Boolean result, not just in the data.
                Me._Eof = (Item.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Item.Data)
                Me._MsgError = ""
                ' _Cols is reset because the listed rows carry only Id and Nombre and cannot fill
                ' a full record.
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "List")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns the rows as objects instead of storing them in
    ''' _Data. It returns an empty list when nothing matches and Nothing when the query fails or
    ''' throws.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegClienteAfiliado)
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)
            Dim Resultado As New List(Of WELVAVEX.AccesoTablas.TRegClienteAfiliado)

            Item.Selected(New TField("A", "CF_Id", "Id"))
            Item.Selected(New TField("A", "CF_Nombre", "Nombre"))

            Item.From(New TFrom("Cliente_Frecuente", "A", True))

            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                Item.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                Item.Where(New TField("A", "CF_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Item.OrdenBy(New TField("A", "CF_Nombre"))

            If Item.Open Then
                ' Each row's Id becomes Afiliado_Id and its Nombre becomes Afiliado_Nombre,
                ' keeping the name order. For example, rows (4, "Oro") and (2, "Plata") give two
                ' objects in that order.
                Resultado = (From L In Item.Data.Rows
                         Select New WELVAVEX.AccesoTablas.TRegClienteAfiliado With
                                {.Afiliado_Id = L("Id"),
                                 .Afiliado_Nombre = L("Nombre")}).ToList()
            Else
                Throw New Exception(Item.MSG_Error)
            End If

            Return Resultado
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Callers must check for Nothing. The reason is only in _MsgError and the log.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the company's plan whose date window contains the current moment into _Cols.
    ''' </summary>
    Public Function List_Cliente_Plan(ByVal pEmp_id As Integer, ByVal pCliente_id As Integer) As Boolean
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)

            Item.Selected(New TField("A", "Emp_Id"))
            Item.Selected(New TField("A", "CF_Id"))
            Item.Selected(New TField("A", "CF_Nombre"))
            Item.Selected(New TField("A", "CF_Monto_Minimo"))
            Item.Selected(New TField("A", "CF_Punto_Costo"))
            Item.Selected(New TField("A", "CF_Punto_Minimo"))
            Item.Selected(New TField("A", "CF_Punto_Valor"))
            Item.Selected(New TField("A", "CF_Rebajar"))
            Item.Selected(New TField("A", "CF_Fecha_Inicial"))
            Item.Selected(New TField("A", "CF_Fecha_Final"))

            Item.From(New TFrom("Cliente_Frecuente", "A", True))

            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            ' CF_Id > 0 leaves out any plan stored with id zero.
            Item.Where(New TField("A", "CF_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' Both bounds are inclusive and compared with Now. A plan running from 1 March to 31
            ' March matches on any instant between those stored values, including the exact start
            ' and end values.
            Item.Where(New TField("A", "CF_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
            Item.Where(New TField("A", "CF_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now))

            If Item.Open Then
                If Item.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Item.Data)
                    ' No ordering is requested, so if several plans are active at once, which row
                    ' lands in _Cols through Record_Load is up to the database.
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "List_Cliente_Plan")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
            '-----------------------------------
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists customers from the Cliente table as Id and Nombre, ordered by name, using the same
    ''' Id/Nombre/all filter choice as List. Like List, it returns True on an empty result and
    ''' leaves emptiness to _Eof.
    ''' </summary>
    Public Function ObtenerClientesActivos(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)

            Item.Selected(New TField("A", "Cliente_Id", "Id"))
            Item.Selected(New TField("A", "Cliente_Nombre", "Nombre"))

            Item.From(New TFrom("Cliente", "A", True))

            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                Item.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                Item.Where(New TField("A", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Item.OrdenBy(New TField("A", "Cliente_Nombre"))

            If Item.Open Then
                Me._Eof = (Item.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Item.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "ObtenerClientesActivos")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the plan keys from the first row of pDt and runs the timestamp pass over the plan and
    ''' its linked tables in one transaction.
    ''' </summary>
    Public Function SalvarClientesCFActivos(ByVal pDt As DataTable) As Boolean
        Try
            Dim Fecha_Act As DateTime = Now
            ' Only row 0's EmpId and CFId are read. An empty table throws here and the method
            ' returns False through the catch.
            Me._Cols.Emp_Id = pDt.Rows(0)("EmpId")
            Me._Cols.CF_Id = pDt.Rows(0)("CFId")

            Me._Transaccion.BeginTransaction()

            ' Modificar_Fecha_CF touches only the stamp, so the plan's field values in the
            ' database stay as they are, unlike in Modify.
            If Not Me.Modificar_Fecha_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the company's branch list through Obtener_Niveles, then marks each branch already
    ''' linked to plan Param.Id by setting its Activo column to True in _Data.
    ''' </summary>
    Public Function ObtenerLocalizacion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            ' Obtener_Niveles leaves one row per branch in _Data.Tables(0), each with Activo =
            ' False. Its query errors also return False here.
            If Obtener_Niveles(Param) Then   '// Me tiene los datos de la localizacion deseada
                ' An empty branch list skips the loop and still returns True.
                If Not Me._Eof Then
                    Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
                    For Each dr As DataRow In Me._Data.Tables(0).Rows
                        Try
                            ' One query object is reused for every branch, so Clear must drop the
                            ' previous branch's conditions before new ones are added.
                            Query.Clear()
                            Query.Selected(New TField("A", "CF_Id"))
                            Query.From(New TFrom("Cliente_Frecuente_Sucursal", "A", True))
                            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(dr("Suc_id")))
                            Query.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                            If Query.Open Then
                                If Query.RowCount > 0 Then
                                    ' Any row in Cliente_Frecuente_Sucursal for this company,
                                    ' branch and plan marks the branch active. With no row, it
                                    ' stays False.
                                    dr("Activo") = True
                                End If
                            Else
                                ' A failed lookup is only logged. That branch keeps Activo = False
                                ' and the loop goes on, so the method can still return True.
                                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "ObtenerLocalizacion")
                            End If
                        Catch ex As Exception
                            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                            Me._MsgError = ex.Message
                            ' An exception stops the loop and returns False, leaving _Data with
                            ' the flags set so far.
                            Return False
                        End Try
                    Next
                End If
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the plan's branch links with the comma list in Param.Sucursales, then runs the
    ''' timestamp pass, all in one transaction.
    ''' </summary>
    Public Function SalvarLocalizacion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Me._Cols.Emp_Id = Param.Empresa
            Me._Cols.CF_Id = Param.Id

            Dim Fecha_Act As DateTime = Now
            Me._Transaccion.BeginTransaction()

            ' Link replacement must come first so the Modificar_CF_Sucursales stamp also covers
            ' the freshly inserted branch rows.
            If Not Me.Asociar_Sucursales(Fecha_Act, Param.Sucursales) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_Fecha_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the company's articles that can be linked to a plan, filtered by article, brand,
    ''' category, supplier and name. It stores them in _Data with columns Id, Emp_Id and Nombre.
    ''' </summary>
    Public Function Consultar_Articulos_Por_Asociar(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim LsNiveles As New List(Of AccesoTablas.TRegArticulo)

            Dim rgenerales As New AccesoTablas.TRegParamGenerales()
            Dim pgenerales As New Welvavex.Parametros.TParametrosGeneral(Me._Transaccion.Conexion)
            ' When the general parameters do not load, the freshly constructed defaults are used,
            ' including their SubNivelesCategoria value.
            If pgenerales.Load Then
                rgenerales = pgenerales.Param
            End If

            Dim Item As New TQuery(Me._Transaccion.Conexion)

            ' Each join builds on the previous level with a growing composite key: B1 matches A1
            ' on two keys, C1 matches B1 on three, D1 matches C1 on four and E1 matches D1 on
            ' five.
            Dim jB1 As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "B1", True)
            jB1.Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
            jB1.Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))

            Dim jC1 As New TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "C1", True)
            jC1.Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
            jC1.Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
            jC1.Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))

            Dim jD1 As New TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "D1", True)
            jD1.Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
            jD1.Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
            jD1.Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
            jD1.Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))

            Dim jE1 As New TJoin(TTipoJoin.Inner, "SubCategoria4_Articulo", "E1", True)
            jE1.Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
            jE1.Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
            jE1.Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
            jE1.Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
            jE1.Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))

            Dim j1 As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)
            ' SubNivelesCategoria picks the deepest category level that Articulo is matched
            ' against. For example, 3 matches A to C1 on Emp_Id, Categoria_Id, SubCategoria_Id and
            ' SubCategoria2_Id. Any value other than 2 to 5 adds no level conditions to this join.
            Select Case rgenerales.SubNivelesCategoria
                Case 5
                    j1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                    j1.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                    j1.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                    j1.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                    j1.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                    j1.Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                Case 4
                    j1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                    j1.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                    j1.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                    j1.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                    j1.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                Case 3
                    j1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                    j1.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                    j1.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                    j1.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                Case 2
                    j1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    j1.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                    j1.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End Select

            If Not Param.Articulos = "Todos" Then
                j1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
            End If

            ' This supplier join is only attached below, when a supplier filter is requested.
            Dim JPrv2 As New TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor", "B", True)
            JPrv2.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Item.Selected(New TField("A", "Articulo_Id", "Id"))
            Item.Selected(New TField("A", "Emp_Id"))
            Item.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            Item.From(New TFrom("Categoria_Articulo", "A1", True))
            Item.From(jB1)
            ' Only the levels the configuration uses are joined. With 4 levels the chain is A1,
            ' B1, C1, D1 and then Articulo, which lines up with the Select Case above.
            If rgenerales.SubNivelesCategoria >= 3 Then
                Item.From(jC1)
            End If
            If rgenerales.SubNivelesCategoria >= 4 Then
                Item.From(jD1)
            End If
            If rgenerales.SubNivelesCategoria >= 5 Then
                Item.From(jE1)
            End If
            Item.From(j1)

            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Not Param.Casas = "Todas" Then
                Item.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If

            ' The Consecutivo filter goes on the same deepest level that Articulo was joined to,
            ' so the category ids in Param.Categorias must belong to that level.
            If Not Param.Categorias = "Todas" Then
                Select Case rgenerales.SubNivelesCategoria
                    Case 5
                        Item.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 4
                        Item.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 3
                        Item.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 2
                        Item.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                End Select
            End If

            If Param.TipoFiltro = AccesoTablas.TParam.Nombre Then
                ' The field name is a concatenated expression, so a Parecido match on Param.Nombre
                ' searches the article name and its id together.
                Item.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Item.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            ' One article can have several matching suppliers, and Distinct keeps it from
            ' appearing once per supplier.
            If Not Param.Proveedores = "Todos" Then
                Item.Distinct = True
                Item.From(JPrv2)
                Item.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
            End If


            Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Not Param.Casas = "Todas" Then
                Item.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If
            ' Articles flagged as external services (Articulo_Servicio_Externo = 1) are left out.
            Item.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(1))

            ' This method neither sets _Eof nor resets _Cols, so the plan keys set by the caller
            ' survive for a later InsertarArticulosAsociados.
            If Item.Open Then
                Me.Clear()
                Me._Data.Tables.Add(Item.Data)
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "Consultar_Articulos_Por_Asociar")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
            '-----------------------------------
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links the articles now in _Data to the plan in _Cols, all with type pTipo, then runs the
    ''' timestamp pass. Consultar_Articulos_Por_Asociar must have filled _Data first.
    ''' </summary>
    Public Function InsertarArticulosAsociados(ByVal pTipo As Integer) As Boolean
        Try
            Dim Fecha_Act As DateTime = Now
            Me._Transaccion.BeginTransaction()

            ' Asociar_Articulos first removes every existing article link of the plan, so this
            ' call replaces the whole set rather than adding to it.
            If Not Me.Asociar_Articulos(pTipo, Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_Fecha_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the articles linked to plan Param.Id with their name and type, as columns Id, Nombre
    ''' and Tipo.
    ''' </summary>
    Public Function ConsultarArticulosAsociados(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)

            Item.Selected(New TField("A", "Articulo_Id", "Id"))
            Item.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Item.Selected(New TField("A", "CF_Tipo", "Tipo"))

            Item.From(New TFrom("Cliente_Frecuente_Articulos", "A", True))
            Item.From(New TFrom("Articulo_Info", "B", True))

            Item.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Item.Where(New TField("A", "CF_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ' These two conditions join each link to Articulo_Info, so a linked article with no
            ' Articulo_Info row is left out of the result.
            Item.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Item.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            If Item.Open Then
                Me._Eof = (Item.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Item.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "ConsultarArticulosAsociados")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether one article is linked to the plan in _Cols. The article's type comes back
    ''' through _MsgError, not as a return value.
    ''' </summary>
    Public Function Articulo_Asociado(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim Item As New TQuery(Me._Transaccion.Conexion)

            Item.Selected(New TField("CF_Tipo"))
            Item.From(New TFrom("Cliente_Frecuente_Articulos", True))

            Item.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))
            Item.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If Item.Open Then
                If Item.RowCount > 0 Then

                    ' The type is prefixed with "TPO:", so type 2 yields "TPO:2" and the caller
                    ' must strip the prefix.
                    Me._MsgError = "TPO:" & Item.Data.Rows(0)("CF_Tipo")
                    Return True
                Else
                    Me._MsgError = "No está asociado"
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "Articulo_Asociado")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates CF_Tipo for each row of pData, which must have EmpId, CFId, ArticuloId and Tipo
    ''' columns, then runs the timestamp pass in the same transaction.
    ''' </summary>
    Public Function ActualizarTipo(ByVal pData As DataTable) As Boolean
        Try
            Dim Fecha_Act As DateTime = Now
            Me._Transaccion.BeginTransaction()
            ' The plan keys for the timestamp pass come only from row 0. An empty table throws
            ' here, after the transaction has begun.
            Me._Cols.Emp_Id = pData.Rows(0)("EmpId")
            Me._Cols.CF_Id = pData.Rows(0)("CFId")
            ' Each row is updated with its own EmpId and CFId, so rows belonging to another plan
            ' are still changed, but only row 0's plan gets the stamp.
            For Each dr As DataRow In pData.Rows
                Dim Item As New TUpdate(Me._Transaccion.Conexion)
                Item.Table = "Cliente_Frecuente_Articulos"
                Item.SetValue("CF_Tipo", New TValue(dr("Tipo")))
                Item.SetValue("CF_Fec_Actualizacion", New TValue(Fecha_Act))
                Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dr("EmpId")))
                Item.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(dr("ArticuloId")))
                Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(dr("CFId")))

                If Not Item.Execute Then
                    Throw New Exception(Item.MSG_Error)
                End If

            Next

            ' Any failed row update has already thrown, so these run only after every row
            ' succeeded.
            If Not Me.Modificar_Fecha_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks one article from the plan in _Cols and runs the timestamp pass on the plan and its
    ''' linked tables in one transaction.
    ''' </summary>
    Public Function RemoveArticulo(ByVal pArticuloId As String) As Boolean
        Try
            Dim Fecha_Act As DateTime = Now
            Me._Transaccion.BeginTransaction()

            Dim Item As New TDelete(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente_Articulos"
            Item.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))
            Item.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If Not Item.Execute Then
                Throw New Exception(Item.MSG_Error)
            End If

            If Not Me.Modificar_Fecha_CF(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Sucursales(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Detalle(Fecha_Act) Then Throw New Exception(Me._MsgError)
            If Not Me.Modificar_CF_Canje(Fecha_Act) Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs the stored procedure CU_Cliente_Frecuente_Reiniciar with Emp_Id and then CF_Id as input
    ''' parameters, in that order. No transaction is begun here.
    ''' </summary>
    Public Function Reiniciar_Plan() As Boolean
        Try
            Dim Item As New TStoreProcedure(Me._Transaccion.Conexion)
            Item.SpName = "CU_Cliente_Frecuente_Reiniciar"
            Item.Param(New TValue(Me._Cols.Emp_Id), TTipoParamSP.Input)
            Item.Param(New TValue(Me._Cols.CF_Id), TTipoParamSP.Input)

            If Not Item.Execute Then
                MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "Reiniciar_Plan")
                Me._MsgError = Item.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Metodos Privados"

    ''' <summary>
    ''' Replaces the plan's article links with the rows in _Data.Tables(0), reading each article id
    ''' from column "Id".
    ''' </summary>
    Private Function Asociar_Articulos(ByVal pTipo As Integer, ByVal pFecha_Act As DateTime) As Boolean
        Try
            ' Emptying the links first makes this a full replacement. A failure here leaves
            ' _MsgError set by Eliminar_Articulos_Asociados.
            If Not Me.Eliminar_Articulos_Asociados() Then Return False
            Dim Item As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim Dr As DataRow = Nothing

            For Each Dr In Me._Data.Tables(0).Rows

                ' Because the plan's links were just deleted, a match can only be a row inserted
                ' earlier in this loop. A result listing article X twice therefore inserts X once.
                If Not Me.YaFueAgregado(Me._Cols.Emp_Id, Me._Cols.CF_Id, CStr(Dr("Id"))) Then

                    Item.Clear()
                    Item.Table = "Cliente_Frecuente_Articulos"
                    Item.Into("Emp_id", New TValue(Me._Cols.Emp_Id))
                    Item.Into("CF_id", New TValue(Me._Cols.CF_Id))
                    Item.Into("Articulo_Id", New TValue(Dr("Id")))
                    Item.Into("CF_Tipo", New TValue(pTipo))
                    Item.Into("CF_Fec_Actualizacion", New TValue(Now))
                    If Not Item.Execute Then
                        Me._MsgError = Item.MSG_Error
                        Return False
                    End If
                End If
            Next
            Return True

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all branch links of the plan in _Cols and inserts one link per id in the comma list.
    ''' </summary>
    Private Function Asociar_Sucursales(ByVal pFecha_Act As DateTime, ByVal pSucursales As String) As Boolean
        Try
            '// No va incluida en el corte de marca de agua Se emplea para el asociado al cliente frecuente
            Dim Delete As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            ' The delete must succeed before any insert. Otherwise the method returns False with
            ' the delete error and inserts nothing.
            Delete.Table = "Cliente_Frecuente_Sucursal"
            Delete.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Delete.Where(New TField("CF_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))
            If Delete.Execute Then
                Dim Item As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
                ' Each piece goes through CInt. "3,5" inserts branches 3 and 5, while an empty
                ' piece or a non-number throws and the catch returns False.
                For Each sucId As String In pSucursales.Split(",")
                    Item.Clear()

                    Item.Table = "Cliente_Frecuente_Sucursal"
                    Item.Into("Emp_id", New TValue(Me._Cols.Emp_Id))
                    Item.Into("CF_id", New TValue(Me._Cols.CF_Id))
                    Item.Into("Suc_Id", New TValue(CInt(sucId)))
                    Item.Into("CF_Fec_Actualizacion", New TValue(pFecha_Act))
                    If Not Item.Execute Then
                        Me._MsgError = Item.MSG_Error
                        Return False
                    End If
                Next

            Else
                Me._MsgError = Delete.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every editable field of _Cols plus the stamp into the plan row matched by Emp_Id and
    ''' CF_Id. Modify uses it as its first step.
    ''' </summary>
    Private Function Modificar_CF(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Item As New TUpdate(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente"
            Item.SetValue("CF_Nombre", New TValue(Me._Cols.Nombre))
            Item.SetValue("CF_Monto_Minimo", New TValue(Me._Cols.Monto_Minimo))
            Item.SetValue("CF_Punto_Costo", New TValue(Me._Cols.Punto_Costo))
            Item.SetValue("CF_Punto_Minimo", New TValue(Me._Cols.Punto_Minimo))
            Item.SetValue("CF_Punto_Valor", New TValue(Me._Cols.Punto_Valor))
            Item.SetValue("CF_Rebajar", New TValue(Me._Cols.Rebajar))
            Item.SetValue("CF_Fecha_Inicial", New TValue(Me._Cols.Fecha_Inicial))
            Item.SetValue("CF_Fecha_Final", New TValue(Me._Cols.Fecha_Final))
            Item.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Item.Execute Then
                Return True
            Else
                Me._MsgError = Item.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps only CF_Fec_Actualizacion on the plan row, leaving its field values untouched. It is
    ''' used by the link-changing methods in place of Modificar_CF.
    ''' </summary>
    Private Function Modificar_Fecha_CF(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Item As New TUpdate(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente"
            Item.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Item.Execute Then
                Return True
            Else
                Me._MsgError = Item.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps every branch link of the plan with the shared timestamp. Modificar_CF_Detalle and
    ''' Modificar_CF_Canje below do the same for the article links and Cliente_Frecuente_Canje rows.
    ''' </summary>
    Private Function Modificar_CF_Sucursales(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Item As New TUpdate(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente_Sucursal"
            Item.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Item.Execute Then
                Return True
            Else
                Me._MsgError = Item.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Modificar_CF_Detalle(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Item As New TUpdate(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente_Articulos"
            Item.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Item.Execute Then
                Return True
            Else
                Me._MsgError = Item.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function Modificar_CF_Canje(ByVal pFecha_Act As DateTime) As Boolean
        Try
            Dim Item As New TUpdate(Me._Transaccion.Conexion)
            Item.Table = "Cliente_Frecuente_Canje"
            Item.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Item.Execute Then
                Return True
            Else
                Me._MsgError = Item.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols. Callers must add a non-empty table first, as
    ''' ListKey and List_Cliente_Plan do.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim dr As DataRow = Me._Data.Tables(0).Rows(0)

        ' The key columns are assigned without a DBNull check, unlike the fields below.
        Me._Cols.Emp_Id = dr.Item("Emp_Id")
        Me._Cols.CF_Id = dr.Item("CF_Id")
        ' A DBNull value is replaced by an empty string. IIf evaluates both arguments, so the
        ' column is read twice either way.
        Me._Cols.Nombre = IIf(Not IsDBNull(dr.Item("CF_Nombre")), dr.Item("CF_Nombre"), "")
        Me._Cols.Monto_Minimo = IIf(Not IsDBNull(dr.Item("CF_Monto_Minimo")), dr.Item("CF_Monto_Minimo"), "")
        Me._Cols.Punto_Costo = IIf(Not IsDBNull(dr.Item("CF_Punto_Costo")), dr.Item("CF_Punto_Costo"), "")
        Me._Cols.Punto_Minimo = IIf(Not IsDBNull(dr.Item("CF_Punto_Minimo")), dr.Item("CF_Punto_Minimo"), "")
        Me._Cols.Punto_Valor = IIf(Not IsDBNull(dr.Item("CF_Punto_Valor")), dr.Item("CF_Punto_Valor"), "")
        Me._Cols.Rebajar = IIf(Not IsDBNull(dr.Item("CF_Rebajar")), dr.Item("CF_Rebajar"), "")
        Me._Cols.Fecha_Inicial = IIf(Not IsDBNull(dr.Item("CF_Fecha_Inicial")), dr.Item("CF_Fecha_Inicial"), "")
        Me._Cols.Fecha_Final = IIf(Not IsDBNull(dr.Item("CF_Fecha_Final")), dr.Item("CF_Fecha_Final"), "")
        dr = Nothing
    End Sub

    ''' <summary>
    ''' The next CF_Id for the company is MAX(CF_Id) + 1, or 1 when the company has no plans (MAX
    ''' comes back DBNull). A failed query throws its error. Existing ids 1, 2 and 7 give 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Item As New TQuery(Me._Transaccion.Conexion)

        ' The maximum is taken per company, so each company numbers its plans independently.
        Item.Selected(New TMax(New TField("A", "CF_id"), "Maximo"))
        Item.From(New TFrom("Cliente_Frecuente", "A", True))
        Item.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

        If Item.Open Then
            If IsDBNull(Item.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(Item.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Throw New Exception(Item.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Lists every branch of the company through the chain Empresa, Nivel1, Nivel2, Nivel3 and
    ''' Sucursal, plus a constant Activo column set to False. The method has no Try, so exceptions
    ''' reach the caller.
    ''' </summary>
    Protected Function Obtener_Niveles(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim Item As New TQuery(Me._Transaccion.Conexion)

        Item.Selected(New TField("A", "Emp_Id"))
        Item.Selected(New TField("A", "Emp_Nombre"))
        Item.Selected(New TField("B", "Nivel1_Id"))
        Item.Selected(New TField("B", "Nivel1_Nombre"))
        Item.Selected(New TField("C", "Nivel2_Id"))
        Item.Selected(New TField("C", "Nivel2_Nombre"))
        Item.Selected(New TField("D", "Nivel3_Id"))
        Item.Selected(New TField("D", "Nivel3_Nombre"))
        Item.Selected(New TField("E", "Suc_Id"))
        Item.Selected(New TField("E", "Suc_Nombre"))
        ' Activo starts False on every row so ObtenerLocalizacion can flip it per branch it finds
        ' linked.
        Item.Selected(New TValue(False, "Activo"))

        Item.From(New TFrom("Empresa", "A", True))
        Item.From(New TFrom("Nivel1", "B", True))
        Item.From(New TFrom("Nivel2", "C", True))
        Item.From(New TFrom("Nivel3", "D", True))
        Item.From(New TFrom("Sucursal", "E", True))

        Item.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        ' Each level is joined to its parent on the company plus all parent level ids, and ids of
        ' zero are left out at every level.
        Item.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        Item.Where(New TField("B", "Nivel1_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Item.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
        Item.Where(New TField("C", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("B", "Nivel1_Id"))
        Item.Where(New TField("C", "Nivel2_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Item.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
        Item.Where(New TField("D", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
        Item.Where(New TField("D", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
        Item.Where(New TField("D", "Nivel3_Id"), OperadoresFiltros.Mayor, New TValue(0))
        Item.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
        Item.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
        ' Only branches whose Suc_CEDI equals Param.EsCedi are listed, so one call returns just
        ' one kind of branch.
        Item.Where(New TField("E", "Suc_CEDI"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))
        Item.Where(New TField("E", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel1_Id"))
        Item.Where(New TField("E", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel2_Id"))
        Item.Where(New TField("E", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("D", "Nivel3_Id"))

        ' Rows are sorted by name at each level, from company down to branch, which groups
        ' branches under their hierarchy.
        Item.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        Item.OrdenBy(New TField("B", "Nivel1_Nombre"), TipoOrden.Ascendente)
        Item.OrdenBy(New TField("C", "Nivel2_Nombre"), TipoOrden.Ascendente)
        Item.OrdenBy(New TField("D", "Nivel3_Nombre"), TipoOrden.Ascendente)
        Item.OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

        ' An empty result still returns True with _Eof set, which ObtenerLocalizacion checks
        ' before its loop.
        If Item.Open Then
            Me._Eof = (Item.RowCount <= 0)
            Me.Clear()
            Me._Data.Tables.Add(Item.Data)
            Me._MsgError = ""
            Me._Cols.Initialize()
            Return True
        Else
            MENSAJES.Metodos.Save_Msg(Me, Item.MSG_Error, "Obtener_Niveles")
            Me._MsgError = Item.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' A failed query is logged and thrown, so Asociar_Articulos returns False.
    ''' </summary>
    Private Function YaFueAgregado(ByVal pEmpId As Integer, ByVal pCFId As Integer, ByVal pArticuloId As String) As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New TField("A", "Articulo_id"))
            Query.From(New TFrom("Cliente_Frecuente_Articulos", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            Query.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New TValue(pCFId))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If Query.Open() Then
                ' Any matching row means the article is already linked to this plan.
                Return (Query.RowCount > 0)
            Else
                MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "YaFueAgregado")
                Throw New Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any branch link exists for the plan. Only Cliente_Frecuente_Sucursal is
    ''' checked.
    ''' </summary>
    Private Function Existen_Referencias(ByVal pEmpId As Integer, ByVal pCFId As Integer) As Boolean
        Dim res As Boolean = False
        Try
            '----------------------------------------
            'Consultar los registros asociados al plan
            '----------------------------------------
            Dim E As New TQuery(Me._Transaccion.Conexion)
            E.Selected(New TField("A", "CF_Id"))
            E.From(New TFrom("Cliente_Frecuente_Sucursal", "A", True))
            E.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmpId))
            E.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pCFId))

            If E.Open Then
                If E.RowCount > 0 Then
                    res = True
                End If
            Else
                Throw New Exception(E.MSG_Error)
            End If

            '----------------------------------------

        Catch ex As Exception
            ' A failed or throwing query counts as having references, and no message is stored.
            res = True
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Deletes every article link of the plan in _Cols. Finding none to delete is still reported by
    ''' Execute, whose result alone decides success.
    ''' </summary>
    Private Function Eliminar_Articulos_Asociados() As Boolean
        Try
            Dim Item As New TDelete(Me._Transaccion.Conexion)
            Item.Clear()
            Item.Table = "Cliente_Frecuente_Articulos"
            Item.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Item.Where(New TField("CF_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CF_Id))

            If Not Item.Execute Then
                Me._MsgError = Item.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#End Region
End Class
