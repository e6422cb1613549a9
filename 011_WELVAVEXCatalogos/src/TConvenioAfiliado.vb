' Reads and writes rows of the Convenio_Afiliado table, using one TRegConvenioAfiliado record
' exposed as Col as both the input and the output. Write methods build TInsert, TUpdate or TDelete
' commands from Col's fields on the inherited transaction's connection. Single-row reads put the
' query result into the inherited _Data dataset and then copy its first row into Col through
' Record_Load. The Lista methods instead return new record lists and leave Col and _Data alone.
' Each query or command method catches its own failures, logs them with Save_Msg, copies the text
' to _MsgError and returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TConvenioAfiliado
    Inherits TManagerTable
    ''' <summary>
    ''' The single working record. Insert, Modify, Remove and the status updates read their values
    ''' and keys from it. ListKey, ListKey_Titular, ListKey_Numero and Existe_Titular overwrite it
    ''' on a hit and reset it with Initialize on a miss.
    ''' </summary>
    Private _Cols As New TRegConvenioAfiliado

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the live instance, so a caller that edits Col's fields changes what the next Insert
    ''' or Modify writes. Assigning Col replaces the instance outright.
    ''' </summary>
    Public Property Col() As TRegConvenioAfiliado
        Get
            Return Me._Cols
        End Get
        Set(value As TRegConvenioAfiliado)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row from Col. Convenio_Afiliado_Id is not written, so the database supplies it, and
    ''' it is read back into Col.Id after a successful execute. Usuario_Id must be set on Col
    ''' beforehand, because it is written as given.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            With New TInsert(Me._Transaccion.Conexion)
                .Table = "Convenio_Afiliado"
                .Into("Convenio_Id", New TValue(Me._Cols.Convenio_Id))
                .Into("Afiliado_Nombre", New TValue(Me._Cols.Nombre))
                .Into("Afiliado_Identificacion", New TValue(Me._Cols.Identificacion))
                .Into("Parentesco_Id", New TValue(Me._Cols.ParentescoId))
                .Into("Afiliado_Activo", New TValue(Me._Cols.Activo))
                .Into("Afiliado_Monto_Maximo", New TValue(Me._Cols.MontoMaximo))
                .Into("Afiliado_Numero_Carne", New TValue(Me._Cols.NumeroCarne))
                .Into("Usuario_Id", New TValue(Me._Cols.Usuario_Id))
                ' The update stamp is taken from the application machine's clock through Now, not
                ' from the database server.
                .Into("Convenio_Afiliado_Fec_Actualizacion", New TValue(Now))
                ' A new member's balance starts equal to the maximum amount, so a MontoMaximo of
                ' 500 stores Afiliado_Saldo 500.
                .Into("Afiliado_Saldo", New TValue(Me._Cols.MontoMaximo))
                If .Execute() Then
                    With New TQuery(Me._Transaccion.Conexion)
                        ' @@IDENTITY returns the last identity value generated on this
                        ' connection's session. If this read fails, Insert still returns True and
                        ' Col.Id keeps its previous value.
                        .Selected(New TField("@@IDENTITY"))
                        If .Open Then
                            ' The identity query selects a single value, so the first cell of the
                            ' first row holds the new key.
                            Me._Cols.Id = .Data.Rows(0).Item(0)
                        End If
                    End With

                    Return True
                Else
                    ' On a failed execute, the builder's own error text is logged under this
                    ' method's name and kept in _MsgError for the caller.
                    Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose Convenio_Afiliado_Id equals Col.Id, so Col
    ''' must first be filled completely, for example by ListKey. Otherwise blank fields overwrite
    ''' stored values. Afiliado_Saldo is not in the set list, so raising MontoMaximo from 500 to 800
    ''' leaves the stored balance untouched.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(Me._Transaccion.Conexion)
                .Table = "Convenio_Afiliado"
                .SetValue("Convenio_Id", New TValue(Me._Cols.Convenio_Id))
                .SetValue("Afiliado_Nombre", New TValue(Me._Cols.Nombre))
                .SetValue("Afiliado_Identificacion", New TValue(Me._Cols.Identificacion))
                .SetValue("Parentesco_Id", New TValue(Me._Cols.ParentescoId))
                .SetValue("Afiliado_Activo", New TValue(Me._Cols.Activo))
                .SetValue("Afiliado_Monto_Maximo", New TValue(Me._Cols.MontoMaximo))
                .SetValue("Afiliado_Numero_Carne", New TValue(Me._Cols.NumeroCarne))
                .SetValue("Usuario_Id", New TValue(Me._Cols.Usuario_Id))
                .SetValue("Convenio_Afiliado_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters the delete on both the row key and Convenio_Id. Col.Id and Col.Convenio_Id must
    ''' therefore both describe the stored row for it to be targeted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(Me._Transaccion.Conexion)
                .Table = "Convenio_Afiliado"
                .Where(New TField("Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))
                .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Convenio_Id))
                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by Col.Id. The selected columns must include every column Record_Load reads,
    ''' Afiliado_Saldo among them, or the load fails inside the Try.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("A", "Convenio_Afiliado_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo"))
                .Selected(New TField("A", "Afiliado_Saldo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                'Valores que lllevan el WHERE
                .Where(New TField("Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs before the new table is added, so _Data.Tables(0) is the
                        ' fresh result when Record_Load reads it.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        'Cargar a las propiedades
                        Me.Record_Load()
                        Return True
                    Else
                        ' On a miss, Initialize also wipes the Id the caller set, so the key has
                        ' to be set again before a retry.
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data for browsing but resets Col instead of loading a row. It returns True even when
    ''' nothing matches; callers tell that case apart through _Eof. The Nombre filter uses a pattern
    ''' match, the Id filter compares Convenio_Afiliado_Id exactly, and any other TipoFiltro returns
    ''' the whole table ordered by name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                ' The key column is aliased to Id, and Parentesco_Id and Afiliado_Saldo are not
                ' selected. This table therefore cannot be passed to Record_Load, which reads
                ' those names.
                .Selected(New TField("A", "Convenio_Afiliado_Id", "Id"))
                .Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Afiliado_Activo", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Numero_Carne", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo", "Afiliado_Monto_Maximo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                .OrdenBy(New TField("A", "Afiliado_Nombre"))

                If .Open Then
                    ' Zero rows sets _Eof to True; one or more rows sets it to False.
                    Me._Eof = IIf(.RowCount > 0, False, True)
                    Me.Clear()
                    Me._Data.Tables.Add(.Data)
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deactivates every row whose Afiliado_Identificacion equals Col.Identificacion, across all
    ''' convenios, not only the row in Col. It also stamps Col.Usuario_Id and the current time on
    ''' each of them.
    ''' </summary>
    Public Function Modify_Estado() As Boolean
        Try
            With New TUpdate(Me._Transaccion.Conexion)
                .Table = "Convenio_Afiliado"
                .SetValue("Afiliado_Activo", New TValue(False))
                .SetValue("Usuario_Id", New TValue(Me._Cols.Usuario_Id))
                .SetValue("Convenio_Afiliado_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Afiliado_Identificacion"), OperadoresFiltros.Igual, New TValue(Me._Cols.Identificacion))

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Afiliado_Activo to False without recording Usuario_Id, and the rows it reaches depend
    ''' on Col.ParentescoId.
    ''' </summary>
    Public Function Desactivar_Afiliados() As Boolean
        Try
            With New TUpdate(Me._Transaccion.Conexion)
                .Table = "Convenio_Afiliado"
                .SetValue("Afiliado_Activo", New TValue(False))
                .SetValue("Convenio_Afiliado_Fec_Actualizacion", New TValue(Now))

                ' ParentescoId 1 is the same value the titular lookups filter on. With it, every
                ' row of Col.Convenio_Id that shares Col.NumeroCarne is deactivated. For convenio
                ' 7 and card "X", all rows in convenio 7 with card "X" go inactive. Any other
                ' value deactivates only the row with Col.Id.
                If Me._Cols.ParentescoId = 1 Then
                    .Where(New TField("Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TValue(Me._Cols.NumeroCarne))
                    .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Convenio_Id))
                Else
                    .Where(New TField("Convenio_Afiliado_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Id))
                    .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Convenio_Id))
                End If

                If .Execute() Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns records for the single convenio given in Param.Consecutivo, narrowed by TipoFiltro.
    ''' It does not touch _Data, _Eof or Col. On failure it returns Nothing rather than an empty
    ''' list, so callers must test for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegConvenioAfiliado)
        Try
            With New TQuery(Me._Transaccion.Conexion)
                Dim Resultado As New List(Of TRegConvenioAfiliado)
                .Selected(New TField("A", "Convenio_Afiliado_Id", "Id"))
                .Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Numero_Carne", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo", "Afiliado_Monto_Maximo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                ' The convenio condition is always added; the TipoFiltro branch only adds a second
                ' condition on top of it.
                .Where(New TField("A", "Convenio_Id"), OperadoresFiltros.Igual, New TValue(Param.Consecutivo))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Afiliado_Identificacion"), OperadoresFiltros.Igual, New TValue(Param.Identificacion))
                ElseIf Param.TipoFiltro = TParam.Nombre_Carne Then
                    ' The pattern is matched against the name and card number joined into one text
                    ' expression. Name "Ana" with card "123" is tested as "Ana123", so one pattern
                    ' can reach either part.
                    .Where(New TField("A.Afiliado_Nombre + Afiliado_Numero_Carne"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "Afiliado_Nombre"))

                If .Open Then
                    ' Each DataRow is read through late binding by its alias, so these names must
                    ' match the aliases in Selected. Saldo is neither selected nor assigned, so it
                    ' keeps the default of a new TRegConvenioAfiliado.
                    Resultado = (From A In .Data.Rows().Cast(Of Object)()
                             Select New TRegConvenioAfiliado With {
                              .Id = A("Id"),
                    .Convenio_Id = A("Convenio_Id"),
                    .ParentescoId = A("Parentesco_Id"),
                    .Nombre = A("Afiliado_Nombre"),
                    .Identificacion = A("Afiliado_Identificacion"),
                    .Activo = A("Afiliado_Activo"),
                    .MontoMaximo = A("Afiliado_Monto_Maximo"),
                    .NumeroCarne = A("Afiliado_Numero_Carne")}).ToList
                Else
                    ' Raising here sends a failed open into the Catch, where it is logged and the
                    ' method returns Nothing.
                    Throw New Exception(.MSG_Error)
                End If

                Return Resultado
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query shape as Lista, with two different filters. The Id filter does a pattern match on
    ''' Afiliado_Identificacion instead of an exact match. The Nombre_Carne filter compares the card
    ''' number exactly with the text passed in Param.Nombre.
    ''' </summary>
    Public Function Lista_NumeroCertificado(ByVal Param As ParamFilter) As List(Of TRegConvenioAfiliado)
        Try
            With New TQuery(Me._Transaccion.Conexion)
                Dim Lista As New List(Of TRegConvenioAfiliado)
                .Selected(New TField("A", "Convenio_Afiliado_Id", "Id"))
                .Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Nombre", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Parentesco_Id", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Numero_Carne", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo", "Afiliado_Monto_Maximo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                .Where(New TField("A", "Convenio_Id"), OperadoresFiltros.Igual, New TValue(Param.Consecutivo))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Afiliado_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Afiliado_Identificacion"), OperadoresFiltros.Parecido, New TConjunto(Param.Identificacion))
                ElseIf Param.TipoFiltro = TParam.Nombre_Carne Then
                    .Where(New TField("A.Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
                End If

                .OrdenBy(New TField("A", "Afiliado_Nombre"))

                If .Open Then
                    Lista = (From A In .Data.Rows().Cast(Of Object)()
                             Select New TRegConvenioAfiliado With {
                              .Id = A("Id"),
                    .Convenio_Id = A("Convenio_Id"),
                    .ParentescoId = A("Parentesco_Id"),
                    .Nombre = A("Afiliado_Nombre"),
                    .Identificacion = A("Afiliado_Identificacion"),
                    .Activo = A("Afiliado_Activo"),
                    .MontoMaximo = A("Afiliado_Monto_Maximo"),
                    .NumeroCarne = A("Afiliado_Numero_Carne")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If

                Return Lista
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the row with Col.NumeroCarne and Parentesco_Id 1, without restricting Convenio_Id. No
    ''' order is set, so when several convenios share that card number, Record_Load loads whichever
    ''' row the query returns first.
    ''' </summary>
    Public Function ListKey_Titular() As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("A", "Convenio_Afiliado_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo"))
                .Selected(New TField("A", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Saldo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                'Valores que lllevan el WHERE
                .Where(New TField("Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TValue(Me._Cols.NumeroCarne))
                .Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        'Cargar a las propiedades
                        Me.Record_Load()
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey_Titular")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the titular of a card within one convenio. Each matching row's Parentesco_Id is looked
    ''' up through TAfiliadoParentesco, and the first row whose parentesco has Titular set becomes
    ''' the loaded record. This costs one extra query per row until a titular is found.
    ''' </summary>
    Public Function ListKey_Numero() As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("A", "Convenio_Afiliado_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo"))
                .Selected(New TField("A", "Afiliado_Saldo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                'Valores que lllevan el WHERE
                .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Convenio_Id))
                .Where(New TField("Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TValue(Me._Cols.NumeroCarne))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        Dim Load As Boolean = False
                        For Each fila As DataRow In .Data.Rows
                            Dim parentesco As New TAfiliadoParentesco(Me._Transaccion.Conexion)
                            parentesco.Col.Id = fila("Parentesco_Id")
                            ' A row whose parentesco lookup fails is skipped rather than ending
                            ' the search.
                            If parentesco.ListKey() Then
                                If parentesco.Col.Titular Then
                                    ' Clone copies only the schema and ImportRow adds this one
                                    ' row. The titular therefore becomes Tables(0).Rows(0), which
                                    ' Record_Load reads.
                                    Dim Data As DataTable = .Data.Clone()
                                    Data.ImportRow(fila)
                                    Me._Data.Tables.Add(Data)
                                    Load = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' With no titular among the rows, the whole result is kept and Record_Load
                        ' takes its first row. The method still returns True in that case.
                        If Not Load Then
                            Me._Data.Tables.Add(.Data)
                        End If
                        'Cargar a las propiedades
                        Me.Record_Load()
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    ' A failed open is rethrown so the Catch logs it under this method's name
                    ' instead of ex.Source.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Numero")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a row exists for the given convenio and card number with Parentesco_Id 1,
    ''' using parameters rather than Col as the key. As a side effect, a hit loads that row into Col
    ''' and a miss resets Col, so the caller's working record is replaced either way.
    ''' </summary>
    Public Function Existe_Titular(ByVal pConvenio As Integer, ByVal pNumeroCarne As String) As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                .Selected(New TField("A", "Convenio_Afiliado_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Afiliado_Numero_Carne"))
                .Selected(New TField("A", "Afiliado_Nombre"))
                .Selected(New TField("A", "Afiliado_Identificacion"))
                .Selected(New TField("A", "Parentesco_Id"))
                .Selected(New TField("A", "Afiliado_Activo"))
                .Selected(New TField("A", "Afiliado_Monto_Maximo"))
                .Selected(New TField("A", "Afiliado_Saldo"))

                .From(New TFrom("Convenio_Afiliado", "A", True))
                'Valores que lllevan el WHERE
                .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(pConvenio))
                .Where(New TField("Afiliado_Numero_Carne"), OperadoresFiltros.Igual, New TValue(pNumeroCarne))
                .Where(New TField("Parentesco_Id"), OperadoresFiltros.Igual, New TValue(1))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        'Cargar a las propiedades
                        Me.Record_Load()
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Metodos Privados"
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Copies _Data.Tables(0).Rows(0) into Col after resetting it, so callers must add a table with
    ''' at least one row first. Every caller in this class does so only after RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Id = .Item("Convenio_Afiliado_Id")
            Me._Cols.Convenio_Id = .Item("Convenio_Id")
            ' A NULL text column becomes an empty string. A row with a NULL Afiliado_Nombre loads
            ' Nombre as "" rather than failing the assignment.
            Me._Cols.Nombre = IIf(Not IsDBNull(.Item("Afiliado_Nombre")), .Item("Afiliado_Nombre"), "")
            Me._Cols.NumeroCarne = IIf(Not IsDBNull(.Item("Afiliado_Numero_Carne")), .Item("Afiliado_Numero_Carne"), "")
            Me._Cols.Identificacion = IIf(Not IsDBNull(.Item("Afiliado_Identificacion")), .Item("Afiliado_Identificacion"), "")
            ' Id, Convenio_Id, Parentesco_Id and Afiliado_Saldo are assigned without a DBNull
            ' check, so a NULL in any of them raises inside the calling method's Try.
            Me._Cols.ParentescoId = .Item("Parentesco_Id")
            ' NULL Afiliado_Activo loads as False and NULL Afiliado_Monto_Maximo loads as 0.
            Me._Cols.Activo = IIf(Not IsDBNull(.Item("Afiliado_Activo")), .Item("Afiliado_Activo"), False)
            Me._Cols.MontoMaximo = IIf(Not IsDBNull(.Item("Afiliado_Monto_Maximo")), .Item("Afiliado_Monto_Maximo"), 0)
            Me._Cols.Saldo = .Item("Afiliado_Saldo")

        End With
    End Sub
#End Region
End Class
