' Maintains the Unidad table of units of measure, one company at a time, and the Unidad_Conversion
' rows that hold each unit's factors toward other units of its type. The Col record is both input
' and output: callers set Emp_Id, Unidad_Id or Tipo on it before a lookup or write, and single-row
' reads refill it through Record_Load. Multi-row reads go into the inherited _Data set, which
' Guardar_Conversion later reads back to rewrite a unit's conversions inside one transaction. When
' a written unit is flagged as default, Insert and Modify clear the flag on the other units of the
' same company and type. Failures are logged through MENSAJES and kept in _MsgError, and the
' public methods return False instead of throwing (Lista returns Nothing).
Imports WELVAVEX.AccesoTablas
Imports System.Collections.Generic

Public Class TUnidad
    Inherits TManagerTable


    ''' <summary>
    ''' Current unit record. It is the input for keyed operations (Emp_Id, Unidad_Id, Tipo) and the
    ''' output of ListKey, Obtener_Default and Obtener_Nombre_Unidad_Default. List and the
    ''' empty-result paths reset it through Initialize.
    ''' </summary>
    Private _Cols As TRegUnidad = New TRegUnidad


    ''' <summary>
    ''' Every query below is built on Me._Transaccion.Conexion rather than on a connection kept by
    ''' this class.
    ''' </summary>
    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record replaces the object that every method reads its key and filters from,
    ''' so any values loaded earlier are discarded.
    ''' </summary>
    Public Property Col As TRegUnidad
        Get
            Return _Cols
        End Get
        Set(value As TRegUnidad)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Writes Col as a new row under a freshly computed Unidad_Id, which is stored back into Col so
    ''' the caller sees the new key. Any exception, including a failed id query in GetNext_Identity,
    ''' ends in the catch and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The id is taken before the insert is built, so Col.Emp_Id must already be set. The
            ' next id depends only on that company's rows.
            Me._Cols.Unidad_Id = GetNext_Identity()

            Dim _QInsert As New AccesoDatos.TInsert(Me._Transaccion.Conexion)

            _QInsert.Table = "Unidad"
            _QInsert.Into("Emp_Id", New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QInsert.Into("Unidad_Id", New AccesoDatos.TValue(Me._Cols.Unidad_Id))
            _QInsert.Into("Unidad_Nombre", New AccesoDatos.TValue(Me._Cols.Nombre))
            _QInsert.Into("Unidad_Simbolo", New AccesoDatos.TValue(Me._Cols.Simbolo))
            _QInsert.Into("Unidad_Tipo", New AccesoDatos.TValue(Me._Cols.Tipo))
            _QInsert.Into("Unidad_Default", New AccesoDatos.TValue(Me._Cols.Unidad_Default))
            ' The update date is the client clock at the moment of the call, not a value taken
            ' from Col.
            _QInsert.Into("Unidad_Fec_Actualizacion", New AccesoDatos.TValue(Now))


            If _QInsert.Execute Then
                ' The clear runs after the insert, so the new row already exists and its own
                ' Unidad_Id keeps it out of the reset. If the clear fails, the method returns
                ' False with _MsgError set by Limpiar_Unidad_Default, even though the insert has
                ' already executed.
                If Me._Cols.Unidad_Default AndAlso Not Limpiar_Unidad_Default() Then Return False
                Return True
            Else
                MENSAJES.Save_Msg(Me, _QInsert.MSG_Error, "Insert")
                Me._MsgError = _QInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the name, symbol, type and default flag of the row keyed by Col.Emp_Id and
    ''' Col.Unidad_Id. The key columns themselves are never rewritten.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try


            Dim _QUpdate As New AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            _QUpdate.Table = "Unidad"
            _QUpdate.SetValue("Unidad_Nombre", New AccesoDatos.TValue(Me._Cols.Nombre))
            _QUpdate.SetValue("Unidad_Simbolo", New AccesoDatos.TValue(Me._Cols.Simbolo))
            _QUpdate.SetValue("Unidad_Tipo", New AccesoDatos.TValue(Me._Cols.Tipo))
            _QUpdate.SetValue("Unidad_Default", New AccesoDatos.TValue(Me._Cols.Unidad_Default))
            _QUpdate.SetValue("Unidad_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            _QUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QUpdate.Where(New AccesoDatos.TField("Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Unidad_Id))

            If _QUpdate.Execute Then
                ' Default handling matches Insert and uses the new Tipo. A unit moved to another
                ' type while flagged becomes the only default of that new type.
                If Me._Cols.Unidad_Default AndAlso Not Limpiar_Unidad_Default() Then Return False
                Return True
            Else
                MENSAJES.Save_Msg(Me, _QUpdate.MSG_Error, "Modify")
                Me._MsgError = _QUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes only the Unidad row for the Col key. Rows in Unidad_Conversion that refer to this
    ''' unit are not touched here.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim _QDelete As New AccesoDatos.TDelete(Me._Transaccion.Conexion)

            _QDelete.Table = "Unidad"
            _QDelete.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QDelete.Where(New AccesoDatos.TField("Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Unidad_Id))

            If _QDelete.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _QDelete.MSG_Error, "Remove")
                Me._MsgError = _QDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one unit by its full key into Col. The raw column names are selected without aliases
    ''' because Record_Load looks them up by those names.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _QListKey As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            _QListKey.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            _QListKey.Selected(New AccesoDatos.TField("A", "Unidad_Id"))
            _QListKey.Selected(New AccesoDatos.TField("A", "Unidad_Nombre"))
            _QListKey.Selected(New AccesoDatos.TField("A", "Unidad_Simbolo"))
            _QListKey.Selected(New AccesoDatos.TField("A", "Unidad_Tipo"))
            _QListKey.Selected(New AccesoDatos.TField("A", "Unidad_Default"))

            _QListKey.From(New AccesoDatos.TFrom("Unidad", "A", True))

            _QListKey.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QListKey.Where(New AccesoDatos.TField("Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Unidad_Id))

            If _QListKey.Open Then
                ' An empty result returns False with Eof set and Col reset. A missing unit and a
                ' failed query therefore both return False, and only _MsgError tells them apart.
                If _QListKey.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_QListKey.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If

            Else
                MENSAJES.Save_Msg(Me, _QListKey.MSG_Error, "ListKey")
                Me._MsgError = _QListKey.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Fills _Data with a display list for one company: Id, Nombre, Símbolo, a SI/NO Default column
    ''' and a Tipo name. Unlike ListKey, it returns True on an empty result with Eof set. It always
    ''' resets Col, because the rows are not loaded into it.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' CASE on Unidad_Tipo with Cantidad as the ELSE value. For example, 3 gives Peso and 6
            ' gives Temperatura, while 1 or any code outside 2 to 6 falls back to Cantidad.
            Dim _Case As New AccesoDatos.TCase(New AccesoDatos.TField("A", "Unidad_Tipo"), New AccesoDatos.TValue("Cantidad"), "Tipo")
            _Case.AddWhen(New AccesoDatos.TValue(2), New AccesoDatos.TValue("Longitud"))
            _Case.AddWhen(New AccesoDatos.TValue(3), New AccesoDatos.TValue("Peso"))
            _Case.AddWhen(New AccesoDatos.TValue(4), New AccesoDatos.TValue("Volumen"))
            _Case.AddWhen(New AccesoDatos.TValue(5), New AccesoDatos.TValue("Superficie"))
            _Case.AddWhen(New AccesoDatos.TValue(6), New AccesoDatos.TValue("Temperatura"))

            ' Shows the default flag as text: True gives SI, and any other value falls to the ELSE
            ' value NO.
            Dim _Case2 As New AccesoDatos.TCase(New AccesoDatos.TField("A", "Unidad_Default"), New AccesoDatos.TValue("NO"), "[Default]")
            _Case2.AddWhen(New AccesoDatos.TValue(True), New AccesoDatos.TValue("SI"))

            Dim _Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Id", "Id"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Nombre", "Nombre"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Simbolo", "Símbolo"))
            _Query.Selected(_Case2)
            _Query.Selected(_Case)

            _Query.From(New AccesoDatos.TFrom("Unidad", "A", True))

            _Query.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

            ' Todas equals UM_Indefinido, so only a specific type adds a type filter. With Todas,
            ' every type of the company is listed.
            If Param.Tipo_Unidad <> TParam_Unidades_de_Medida.Todas Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Tipo_Unidad))
            End If


            ' TipoFiltro adds at most one extra filter: an exact Id, or a name match using the
            ' Parecido operator over TConjunto(Param.Nombre). Any other value lists the whole
            ' company.
            If Param.TipoFiltro = TParam.Id Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            _Query.OrdenBy(New AccesoDatos.TField("A", "Unidad_Nombre"), AccesoDatos.TipoOrden.Ascendente)


            If _Query.Open Then
                Me._Eof = Not (_Query.RowCount > 0)
                Me.Clear()
                Me._Data.Tables.Add(_Query.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Save_Msg(Me, _Query.MSG_Error, "List")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same filters and ordering as List but returns TRegUnidad objects instead of filling
    ''' _Data, and leaves Eof and Col unchanged. Each object gets Unidad_Id, Nombre, Simbolo,
    ''' TipoNombre from the Tipo text, and Unidad_Default. Emp_Id and the numeric Tipo are not
    ''' filled. On failure it returns Nothing rather than an empty list, so callers must test for
    ''' Nothing.
    ''' </summary>
    Function Lista(Param As ParamFilter) As List(Of TRegUnidad)
        Try
            Dim _Return As New List(Of TRegUnidad)

            Dim _Case As New AccesoDatos.TCase(New AccesoDatos.TField("A", "Unidad_Tipo"), New AccesoDatos.TValue("Cantidad"), "Tipo")
            _Case.AddWhen(New AccesoDatos.TValue(2), New AccesoDatos.TValue("Longitud"))
            _Case.AddWhen(New AccesoDatos.TValue(3), New AccesoDatos.TValue("Peso"))
            _Case.AddWhen(New AccesoDatos.TValue(4), New AccesoDatos.TValue("Volumen"))
            _Case.AddWhen(New AccesoDatos.TValue(5), New AccesoDatos.TValue("Superficie"))
            _Case.AddWhen(New AccesoDatos.TValue(6), New AccesoDatos.TValue("Temperatura"))

            Dim _Case2 As New AccesoDatos.TCase(New AccesoDatos.TField("A", "Unidad_Default"), New AccesoDatos.TValue("NO"), "[Default]")
            _Case2.AddWhen(New AccesoDatos.TValue(True), New AccesoDatos.TValue("SI"))

            Dim _Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Id", "Id"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Nombre", "Nombre"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Simbolo", "Símbolo"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Default", "[Default]"))
            _Query.Selected(_Case2)
            _Query.Selected(_Case)

            _Query.From(New AccesoDatos.TFrom("Unidad", "A", True))

            _Query.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

            If Param.Tipo_Unidad <> TParam_Unidades_de_Medida.Todas Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Tipo_Unidad))
            End If

            If Param.TipoFiltro = TParam.Id Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _Query.Where(New AccesoDatos.TField("A", "Unidad_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            _Query.OrdenBy(New AccesoDatos.TField("A", "Unidad_Nombre"), AccesoDatos.TipoOrden.Ascendente)


            If _Query.Open Then

                ' With no rows, the projection gives an empty list, which is returned as is.
                _Return = (From A In _Query.Data.Rows Select New TRegUnidad With
                                                   {
                                                      .Unidad_Id = A("Id"),
                                                      .Nombre = A("Nombre"),
                                                      .Simbolo = A("Símbolo"),
                                                      .TipoNombre = A("Tipo"),
                                                       .Unidad_Default = A("Default")
                                                 }).ToList()


            Else
                ' Throwing sends a failed query through the same catch as an error during mapping,
                ' so both end as Nothing with _MsgError set.
                Throw New Exception(_Query.MSG_Error)

            End If

            Return _Return

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the default unit of Param.Empresa and Param.Tipo_Unidad into Col through Record_Load.
    ''' The filters come from Param, not from Col, so Col does not need to be prepared. If several
    ''' rows carry the flag, Record_Load keeps the first row returned.
    ''' </summary>
    Public Function Obtener_Default(Param As ParamFilter) As Boolean
        Try
            Dim _Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Id"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Nombre"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Simbolo"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Tipo"))
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Default"))

            _Query.From(New AccesoDatos.TFrom("Unidad", "A", True))

            _Query.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            _Query.Where(New AccesoDatos.TField("A", "Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Tipo_Unidad))
            _Query.Where(New AccesoDatos.TField("A", "Unidad_Default"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, _Query.MSG_Error, "Obtener_Unidad_Default")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the name of the default unit for Col.Emp_Id and Col.Tipo, which must be set
    ''' beforehand. On success only Col.Nombre changes, so the rest of Col keeps its previous
    ''' values. On an empty result, Col is reset entirely and those inputs are lost.
    ''' </summary>
    Public Function Obtener_Nombre_Unidad_Default() As Boolean
        Try
            Dim _Query As New AccesoDatos.TQuery(Me._Transaccion.Conexion)
            _Query.Selected(New AccesoDatos.TField("A", "Unidad_Nombre", "Nombre"))

            _Query.From(New AccesoDatos.TFrom("Unidad", "A", True))

            _Query.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _Query.Where(New AccesoDatos.TField("A", "Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Tipo))
            _Query.Where(New AccesoDatos.TField("A", "Unidad_Default"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    ' Only the first row is read. The query has no ORDER BY, so with more than one
                    ' flagged unit the database decides which row comes first.
                    Me._Cols.Nombre = _Query.Data.Rows(0)("Nombre")
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, _Query.MSG_Error, "Obtener_Unidad_Default")
                Me._MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists every unit of Col.Emp_Id and Col.Tipo, each with the factor stored for converting from
    ''' Col.Unidad_Id to that unit. Col is used only as input and is not reset. The rows go to
    ''' _Data, and Col is left as it was.
    ''' </summary>
    Public Function Obtener_Lista_Unidades_x_Tipo() As Boolean
        Try
            Dim _Dim_Query = New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' The Unidad_Id condition sits in the LEFT JOIN rather than in WHERE. This way, units
            ' with no stored conversion from Col's unit still appear instead of being dropped.
            Dim _Join As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Unidad_Conversion", "B", True)
            _Join.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            _Join.Where(New AccesoDatos.TField("B", "Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Unidad_Id))
            _Join.Where(New AccesoDatos.TField("B", "Unidad_Conversion_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Unidad_Id"))

            ' A missing conversion shows as 0. For example, if unit 5 has a stored factor of 1000
            ' toward unit 7 and nothing else, listing for unit 5 gives Factor 1000 on unit 7 and 0
            ' on every other unit of the type, including unit 5 itself.
            Dim _IsNull As New AccesoDatos.TIsNull(New AccesoDatos.TField("B", "Unidad_Conversion_Factor"), New AccesoDatos.TValue(0), "Factor")

            _Dim_Query.Selected(New AccesoDatos.TField("A", "Unidad_Id", "Id"))
            _Dim_Query.Selected(New AccesoDatos.TField("A", "Unidad_Nombre", "Nombre"))
            _Dim_Query.Selected(New AccesoDatos.TField("A", "Unidad_Default", "EsDefault"))
            _Dim_Query.Selected(_IsNull)

            _Dim_Query.From(New AccesoDatos.TFrom("Unidad", "A", True))
            _Dim_Query.From(_Join)

            _Dim_Query.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _Dim_Query.Where(New AccesoDatos.TField("A", "Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Tipo))

            If _Dim_Query.Open Then
                If _Dim_Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Dim_Query.Data)
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Return False
                End If
            Else
                MENSAJES.Save_Msg(Me, _Dim_Query.MSG_Error, "Obtener_Lista_Unidades_x_Tipo")
                Me._MsgError = _Dim_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the whole set of conversions for Col's unit with the rows in _Data.Tables(0),
    ''' inside one transaction. Deleting first means only the newly written rows remain, and an
    ''' empty table leaves the unit with no conversions. A failure in either step is rethrown with
    ''' _MsgError and then rolled back.
    ''' </summary>
    Public Function Guardar_Conversion() As Boolean
        Try
            Me._Transaccion.BeginTransaction()

            If Not Me.Eliminar_Conversiones_Actuales() Then Throw New Exception(Me._MsgError)

            If Not Me.Insertar_Conversion() Then Throw New Exception(Me._MsgError)

            Me._Transaccion.Commit()

            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            ' The rollback undoes the delete and any rows Insertar_Conversion wrote before the one
            ' that failed.
            Me._Transaccion.RollBack()

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets Col, then copies row 0 of the first table into it. There is no row check here, so
    ''' callers in this class test RowCount &gt; 0 first. A NULL name or symbol becomes an empty
    ''' string and a NULL type becomes 1. Emp_Id, Unidad_Id and Unidad_Default are read without a
    ''' NULL guard.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Unidad_Id = .Item("Unidad_Id")
            Me._Cols.Nombre = IIf(Not IsDBNull(.Item("Unidad_Nombre")), .Item("Unidad_Nombre"), "")
            Me._Cols.Simbolo = IIf(Not IsDBNull(.Item("Unidad_Simbolo")), .Item("Unidad_Simbolo"), "")
            Me._Cols.Tipo = CInt(IIf(Not IsDBNull(.Item("Unidad_Tipo")), .Item("Unidad_Tipo"), 1))
            Me._Cols.Unidad_Default = .Item("Unidad_Default")

        End With

    End Sub

    ''' <summary>
    ''' Ids are numbered per company, not across the whole table. Returns 1 when the company has no
    ''' units, because MAX gives NULL. A query that fails to open raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        ' Example: a company whose units are 1, 2 and 5 gets 6. Gaps left by deleted units are
        ' never reused.
        Dim _Query = New AccesoDatos.TQuery(Me._Transaccion.Conexion)

        _Query.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Unidad_id"), "Maximo"))

        _Query.From(New AccesoDatos.TFrom("Unidad", "A", True))
        _Query.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))

        If _Query.Open Then
            If Not IsDBNull(_Query.Data.Rows(0).Item("Maximo")) Then
                Return _Query.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(_Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Clears the default flag on every other unit with the same company and type as Col, so Col's
    ''' own row stays the only default. For example, with unit 4 flagged in company 1, type 3,
    ''' saving unit 9 as default there resets unit 4 and keeps 9. Units of other types keep their
    ''' own defaults.
    ''' </summary>
    Private Function Limpiar_Unidad_Default() As Boolean
        Try

            Dim _QUpdate As New AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            _QUpdate.Table = "Unidad"
            _QUpdate.SetValue("Unidad_Default", New AccesoDatos.TValue(0))
            _QUpdate.SetValue("Unidad_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            _QUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QUpdate.Where(New AccesoDatos.TField("Unidad_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Tipo))
            _QUpdate.Where(New AccesoDatos.TField("Unidad_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(Me._Cols.Unidad_Id))

            If _QUpdate.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _QUpdate.MSG_Error, "Modify")
                Me._MsgError = _QUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every conversion whose source is Col's unit, whatever its target. It runs inside the
    ''' transaction opened by Guardar_Conversion.
    ''' </summary>
    Private Function Eliminar_Conversiones_Actuales() As Boolean
        Try

            Dim _QDelete As New AccesoDatos.TDelete(Me._Transaccion.Conexion)

            _QDelete.Table = "Unidad_Conversion"
            _QDelete.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _QDelete.Where(New AccesoDatos.TField("Unidad_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Unidad_Id))

            If _QDelete.Execute Then
                Return True
            Else
                MENSAJES.Save_Msg(Me, _QDelete.MSG_Error, "Eliminar_Conversiones_Actuales")
                Me._MsgError = _QDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Unidad_Conversion row for each row of _Data.Tables(0), all with Col's Emp_Id and
    ''' Unidad_Id as the source. Each row must have the columns Unidad_Conversion_Id and
    ''' Conversion_Factor. These differ from the Id and Factor aliases that
    ''' Obtener_Lista_Unidades_x_Tipo loads into _Data.
    ''' </summary>
    Private Function Insertar_Conversion() As Boolean
        Try
            Dim _QInsert As New AccesoDatos.TInsert(Me._Transaccion.Conexion)

            ' Stops at the first failed insert and returns False. Rows written before it remain
            ' until Guardar_Conversion rolls back.
            For Each _Row As DataRow In Me._Data.Tables(0).Rows

                _QInsert.Table = "Unidad_Conversion"
                _QInsert.Into("Emp_Id", New AccesoDatos.TValue(Me._Cols.Emp_Id))
                _QInsert.Into("Unidad_Id", New AccesoDatos.TValue(Me._Cols.Unidad_Id))
                _QInsert.Into("Unidad_Conversion_Id", New AccesoDatos.TValue(_Row.Item("Unidad_Conversion_Id")))
                _QInsert.Into("Unidad_Conversion_Factor", New AccesoDatos.TValue(_Row.Item("Conversion_Factor")))
                _QInsert.Into("Unidad_Conversion_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                If _QInsert.Execute Then
                    ' The single TInsert is reused, so it is cleared after each row to keep the
                    ' next row's columns from adding to the previous ones. Table is set again at
                    ' the top of every pass.
                    _QInsert.Clear()
                Else
                    MENSAJES.Save_Msg(Me, _QInsert.MSG_Error, "Insertar_Conversion")
                    Me._MsgError = _QInsert.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

''' <summary>
''' ParamFilter.Tipo_Unidad in the unit lists: Todas (UM_Indefinido, the default) lists every type.
''' </summary>
Public Enum TParam_Unidades_de_Medida
    Todas = TTipo_Unidad_Medida.UM_Indefinido
End Enum
