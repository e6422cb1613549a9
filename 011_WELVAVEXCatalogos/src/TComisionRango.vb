' Keeps one company's commission ranges (Comision_Rango) and their per-category percentages
' (Comision_Utilidad) in step with data the caller edits. Most operations filter on the company id
' held in _Cols.Emp_Id; List and Lista take it from Param.Empresa instead. Insert and InsertaLista
' each open a transaction. They first delete every stored range missing from the incoming set,
' together with its percentages, then insert entries whose id is 0 under ids from GetNext_Identity
' and update the rest. List and Lista_Utilidad load _Data.Tables(0) with the column aliases that
' Insert and Insertar_Utilidad read back, so a loaded table can be edited and saved again. Public
' methods log failures through Save_Msg, copy them to _MsgError and return False or Nothing
' instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TComisionRango : Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Carries the company id that filters nearly every statement and the Rango_Id key used by
    ''' Modify, Remove and ListKey; ListKey fills it from the fetched row, while List,
    ''' Lista_Utilidad and a missed ListKey reset it with Initialize.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegComisionRango


    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Callers set Emp_Id (and Rango_Id for single-row calls) through this before calling the CRUD
    ''' methods, because none of them take the key as a parameter.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegComisionRango
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegComisionRango)
            _Cols = value
        End Set
    End Property

#Region "  CRUD  "

    ''' <summary>
    ''' Saves the whole range table held in _Data.Tables(0), which needs columns Id, Desde and Hasta
    ''' as List produces them; a row with Id 0 is inserted as a new range and any other Id updates
    ''' the matching stored range.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            _Transaccion.BeginTransaction()
            ' Runs after BeginTransaction on the same connection, so ranges dropped from the table
            ' are deleted before any insert; the ids they free can then be reused, e.g. stored 1,
            ' 2 and 5 with 5 dropped gives the next new row id 3.
            If Not Verificar_Rangos_Eliminados Then
                Throw New Exception(Me._MsgError)
            End If

            Dim cInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim cUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            For Each Row As DataRow In _Data.Tables(0).Rows
                'ESTO ES PARA INSERTAR LAS COLUMNAS NUEVAS
                If Row("Id") = 0 Then

                    ' Asked once per new row after the previous insert has executed, so the
                    ' maximum grows inside the loop: with a stored maximum of 6, two new rows get
                    ' 7 and 8. _Cols.Rango_Id is left holding the last id assigned.
                    _Cols.Rango_Id = Me.GetNext_Identity()

                    cInsert.Table = "Comision_Rango"
                    cInsert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cInsert.Into("Rango_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))
                    cInsert.Into("Comision_Valor_Incial", New WELVAVEX.AccesoDatos.TValue(Row("Desde")))
                    cInsert.Into("Comision_Valor_Final", New WELVAVEX.AccesoDatos.TValue(Row("Hasta")))
                    cInsert.Into("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If cInsert.Execute Then

                        ' Clear empties the reused builder so the next row's columns don't pile
                        ' onto this one.
                        cInsert.Clear()
                    Else
                        Throw New Exception(cInsert.MSG_Error)

                    End If

                Else
                    'ESTO ES PARA ACTUALIZAR COLUMNAS
                    cUpdate.Table = "Comision_Rango"
                    cUpdate.SetValue("Comision_Valor_Incial", New WELVAVEX.AccesoDatos.TValue(Row("Desde")))
                    cUpdate.SetValue("Comision_Valor_Final", New WELVAVEX.AccesoDatos.TValue(Row("Hasta")))
                    cUpdate.SetValue("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                    ' Both conditions are re-added on every pass, which only works because Clear
                    ' after each Execute drops the previous row's Where terms.
                    cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Row("Id")))

                    If cUpdate.Execute Then

                        cUpdate.Clear()
                    Else
                        Throw New Exception(cUpdate.MSG_Error)

                    End If
                End If
            Next

            ' Commit is reached only when every row succeeded; any Throw above jumps to the catch,
            ' which rolls back the deletions and writes made so far.
            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            _Transaccion.RollBack()
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Updates one range, keyed by _Cols.Emp_Id and _Cols.Rango_Id, from _Cols.Valor_Incial and
    ''' _Cols.Valor_Final without opening a transaction; zero matching rows is not checked here, so
    ''' the result depends only on what Execute reports.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim cUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            cUpdate.Table = "Comision_Rango"
            cUpdate.SetValue("Comision_Valor_Incial", New WELVAVEX.AccesoDatos.TValue(_Cols.Valor_Incial))
            cUpdate.SetValue("Comision_Valor_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Valor_Final))
            cUpdate.SetValue("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))

            If cUpdate.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cUpdate.MSG_Error, "Update")
                Me._MsgError = cUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes only the Comision_Rango row for the key in _Cols; unlike Eliminar_Rangos_Definicion
    ''' it leaves that range's Comision_Utilidad rows in place.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim cDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            '/////////// NO SE USA TRANSACCION PUES SI NO HAY REFERENCIAS NO TIENE SENTIDO CON LA TRANSACCION ////////////

            cDelete.Table = "Comision_Rango"
            cDelete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            cDelete.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))

            If cDelete.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cDelete.MSG_Error, "Remove")
                Me._MsgError = cDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fetches the single range identified by Emp_Id and Rango_Id in _Cols and, when found,
    ''' replaces _Data with the result and copies the first row into _Cols through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Incial"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Final"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Fec_Actualizacion"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", "A", True))

            cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))

            If cSelect.Open Then
                If cSelect.RowCount > 0 Then
                    '---> hay datos
                    Me._Eof = False
                    Me.Clear()
                    ' Clear runs before the new table is added so that the result is
                    ' _Data.Tables(0), the table Record_Load and the save methods read.
                    _Data.Tables.Add(cSelect.Data)
                    Me.Record_Load()
                    Return True

                Else
                    '---> No hay Datos
                    Me._Eof = True
                    Me._MsgError = "No hay datos"

                    'HACE QUE LAS COLUMNAS QUEDEN VACIAS
                    _Cols.Initialize()
                    Return False

                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cSelect.MSG_Error, "ListKey")
                Me._MsgError = cSelect.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads every range of Param.Empresa into _Data.Tables(0) as Id, Desde and Hasta, the exact
    ''' names Insert and Verificar_Rangos_Eliminados expect. An empty result still returns True,
    ''' leaving only _Eof set to True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id", "Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Incial", "Desde"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Final", "Hasta"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", "A", True))

            cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            If cSelect.Open Then
                ' _Eof is worked out from RowCount before Clear runs; e.g. zero rows gives True.
                Me._Eof = IIf(cSelect.RowCount <= 0, True, False)
                Me.Clear()

                _Data.Tables.Add(cSelect.Data)
                Me._MsgError = ""

                'HACE QUE LAS COLUMNAS QUEDEN VACIAS
                _Cols.Initialize()
                Return True

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cSelect.MSG_Error, "List")
                Me._MsgError = cSelect.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Replaces the company's full set of percentages in one transaction:
    ''' Limpiar_Utilidades_Actuales deletes them all, then each row of _Data.Tables(0) is inserted
    ''' from its Rango_Id, Categoria_Id and Porcentaje columns, the names Lista_Utilidad produces.
    ''' </summary>
    Public Function Insertar_Utilidad() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Limpiar_Utilidades_Actuales() Then
                Dim cInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                For Each Row As DataRow In _Data.Tables(0).Rows
                    cInsert.Table = "Comision_Utilidad"
                    cInsert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cInsert.Into("Rango_Id", New WELVAVEX.AccesoDatos.TValue(Row("Rango_Id")))
                    cInsert.Into("Categoria_Id", New WELVAVEX.AccesoDatos.TValue(Row("Categoria_Id")))
                    cInsert.Into("Comision_Porcentaje", New WELVAVEX.AccesoDatos.TValue(Row("Porcentaje")))
                    cInsert.Into("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If cInsert.Execute Then

                        cInsert.Clear()
                    Else
                        Throw New Exception(cInsert.MSG_Error)

                    End If
                Next
            Else
                ' The helper has already logged and stored its message, so this rethrow only
                ' routes control to the rollback below.
                Throw New Exception(Me._MsgError)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            _Transaccion.RollBack()
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Filters on _Cols.Emp_Id, not a parameter, and then calls Initialize, so Emp_Id must be set
    ''' again before Insertar_Utilidad or any other call that relies on it.
    ''' </summary>
    Public Function Lista_Utilidad() As Boolean
        Try
            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Porcentaje", "Porcentaje"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Utilidad", "A", True))

            cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If cSelect.Open Then
                Me._Eof = IIf(cSelect.RowCount <= 0, True, False)
                Me.Clear()

                _Data.Tables.Add(cSelect.Data)
                Me._MsgError = ""

                'HACE QUE LAS COLUMNAS QUEDEN VACIAS
                _Cols.Initialize()
                Return True

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cSelect.MSG_Error, "Lista_Utilidad")
                Me._MsgError = cSelect.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Utilidad")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does what Insert does but takes the ranges as objects: Rango_Id 0 marks a new range, and
    ''' Valor_Incial and Valor_Final give the bounds. The company still comes from _Cols.Emp_Id.
    ''' </summary>
    Public Function InsertaLista(ByVal pRangos As List(Of WELVAVEX.AccesoTablas.TRegComisionRango)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Calls the list overload, which compares stored ids with the Rango_Id of each object
            ' in pRangos instead of with _Data.
            If Not Verificar_Rangos_Eliminados(pRangos) Then
                Throw New Exception(Me._MsgError)
            End If

            Dim cInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim cUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            For Each obj As WELVAVEX.AccesoTablas.TRegComisionRango In pRangos
                'ESTO ES PARA INSERTAR LAS COLUMNAS NUEVAS
                If obj.Rango_Id = 0 Then

                    _Cols.Rango_Id = Me.GetNext_Identity()

                    cInsert.Table = "Comision_Rango"
                    cInsert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cInsert.Into("Rango_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rango_Id))
                    cInsert.Into("Comision_Valor_Incial", New WELVAVEX.AccesoDatos.TValue(obj.Valor_Incial))
                    cInsert.Into("Comision_Valor_Final", New WELVAVEX.AccesoDatos.TValue(obj.Valor_Final))
                    cInsert.Into("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                    If cInsert.Execute Then

                        cInsert.Clear()
                    Else
                        Throw New Exception(cInsert.MSG_Error)

                    End If

                Else
                    'ESTO ES PARA ACTUALIZAR COLUMNAS
                    cUpdate.Table = "Comision_Rango"
                    cUpdate.SetValue("Comision_Valor_Incial", New WELVAVEX.AccesoDatos.TValue(obj.Valor_Incial))
                    cUpdate.SetValue("Comision_Valor_Final", New WELVAVEX.AccesoDatos.TValue(obj.Valor_Final))
                    cUpdate.SetValue("Comision_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
                    cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cUpdate.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(obj.Rango_Id))

                    If cUpdate.Execute Then
                        cUpdate.Clear()
                    Else
                        Throw New Exception(cUpdate.MSG_Error)

                    End If
                End If
            Next

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' Logs under ex.Source, not under a fixed method name as the other methods do.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's ranges as objects instead of loading _Data, so _Data, _Eof and _Cols
    ''' stay untouched. No rows gives an empty list; a failed query gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegComisionRango)
        Try
            Dim lst As New List(Of WELVAVEX.AccesoTablas.TRegComisionRango)

            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id", "Id"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Incial", "Desde"))
            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision_Valor_Final", "Hasta"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", "A", True))

            cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            If cSelect.Open Then
                ' Only Rango_Id and the two bounds are filled; Emp_Id and Fec_Actualizacion of
                ' each object keep whatever the constructor leaves.
                lst = (From A In cSelect.Data.Rows _
                                    Select New WELVAVEX.AccesoTablas.TRegComisionRango With {
                                      .Rango_Id = A.Item("Id"),
                                      .Valor_Incial = A.Item("Desde"),
                                      .Valor_Final = A.Item("Hasta")
                                    }).ToList
            Else
                Throw New Exception(cSelect.MSG_Error)
            End If

            Return lst
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#Region " Metodos Generador "

    ''' <summary>
    ''' Reads row 0 without checking the row count, so it relies on ListKey calling it only when
    ''' RowCount is above 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Rango_Id = .Item("Rango_Id")
            _Cols.Valor_Incial = .Item("Comision_Valor_Incial")
            _Cols.Valor_Final = .Item("Comision_Valor_Final")
            _Cols.Fec_Actualizacion = .Item("Comision_Fec_Actualizacion")
        End With

    End Sub

    ''' <summary>
    ''' The next id is the company's highest Rango_Id plus one, so existing ids 1, 2 and 5 give 6. A
    ''' company with no ranges gets a NULL maximum and starts at 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Consecutivo As Long


        ' Runs on the caller's connection with no Try, so a failure here surfaces in the catch of
        ' Insert or InsertaLista, which rolls the whole batch back.
        Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        cSelect.Selected(New TMax(New WELVAVEX.AccesoDatos.TField("A", "Rango_Id"), "Maximo"))
        cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", "A", True))
        cSelect.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

        If cSelect.Open Then

            If Not IsDBNull(cSelect.Data.Rows(0).Item("Maximo")) Then
                Consecutivo = cSelect.Data.Rows(0).Item("Maximo") + 1
            Else
                Consecutivo = 1
            End If
        Else
            Throw New Exception(cSelect.MSG_Error)
        End If

        Return Consecutivo
    End Function

#End Region

    ''' <summary>
    ''' Deletes every Comision_Utilidad row of the company; it returns True when Execute succeeds,
    ''' even if there was nothing to delete.
    ''' </summary>
    Private Function Limpiar_Utilidades_Actuales() As Boolean
        Try
            Dim cDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            cDelete.Table = "Comision_Utilidad"
            cDelete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If cDelete.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cDelete.MSG_Error, "Limpiar_Utilidades_Actuales")
                Me._MsgError = cDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Limpiar_Utilidades_Actuales")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pRangos_Eliminados is a comma-separated id list such as "2,4", and each entry is converted
    ''' with CInt. Each id first loses its Comision_Utilidad rows, then its Comision_Rango row, so
    ''' no percentage is left for a deleted range. Processing stops at the first failure.
    ''' </summary>
    Private Function Eliminar_Rangos_Definicion(ByVal pRangos_Eliminados As String) As Boolean
        Try
            Dim cDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Dim cDeleteU As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Dim rng() As String
            rng = pRangos_Eliminados.Split(",")

            For Each r As String In rng
                cDelete.Table = "Comision_Utilidad"
                cDelete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                cDelete.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(CInt(r)))

                If cDelete.Execute Then
                    ' Both builders are cleared after each Execute so the next id's two Where
                    ' terms replace this id's instead of being added to them.
                    cDelete.Clear()
                    cDeleteU.Table = "Comision_Rango"
                    cDeleteU.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                    cDeleteU.Where(New WELVAVEX.AccesoDatos.TField("Rango_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(CInt(r)))
                    If cDeleteU.Execute Then
                        cDeleteU.Clear()
                    Else
                        Throw New Exception(cDeleteU.MSG_Error)
                    End If

                Else
                    Throw New Exception(cDelete.MSG_Error)
                End If
            Next

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Eliminar_Rangos_Definicion")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the ids stored for the company that no longer appear in the Id column of
    ''' _Data.Tables(0) and deletes them. For example, stored 1, 2 and 3 against a table holding 1,
    ''' 3 and a new 0 gives "2". It needs _Data already loaded, and it deletes nothing when the
    ''' company has no stored ranges.
    ''' </summary>
    Public Function Verificar_Rangos_Eliminados() As Boolean
        Try
            Dim _Rangos As String = ""
            Dim _Interar As Boolean = True

            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("", "Rango_Id", "Id"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", True))
            cSelect.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If cSelect.Open Then
                If cSelect.RowCount > 0 Then
                    For Each Row As DataRow In cSelect.Data.Rows

                        ' A linear scan of the working table for each stored id; rows with Id 0
                        ' never match, since stored ids come from GetNext_Identity and start at 1.
                        For Each _Rows As DataRow In _Data.Tables(0).Rows
                            If Row("Id") = _Rows("Id") Then
                                _Interar = False
                                Exit For
                            End If
                        Next
                        If _Interar Then
                            If _Rangos = "" Then
                                _Rangos = Row("Id").ToString()
                            Else
                                _Rangos = _Rangos & "," & Row("Id").ToString()
                            End If
                        End If
                        ' Resets the flag for the next stored id, because a match found for one id
                        ' must not hide the next.
                        _Interar = True
                    Next

                    ' Deletion happens once, after the whole list is built, so a failure leaves
                    ' _MsgError set by Eliminar_Rangos_Definicion and is rethrown from here.
                    If _Rangos <> "" Then
                        If Not Eliminar_Rangos_Definicion(_Rangos) Then
                            Throw New Exception(Me._MsgError)
                        End If
                    End If

                End If
            Else
                Throw New Exception(cSelect.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Verificar_Rangos_Eliminados")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same check as the public overload, with the incoming ids taken from the objects' Rango_Id
    ''' instead of from _Data.
    ''' </summary>
    Private Function Verificar_Rangos_Eliminados(ByVal pRangos As System.Collections.Generic.List(Of WELVAVEX.AccesoTablas.TRegComisionRango)) As Boolean
        Try
            Dim _Rangos As String = ""
            Dim _Interar As Boolean = True

            Dim cSelect As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            cSelect.Selected(New WELVAVEX.AccesoDatos.TField("", "Rango_Id", "Id"))
            cSelect.From(New WELVAVEX.AccesoDatos.TFrom("Comision_Rango", True))
            cSelect.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))

            If cSelect.Open Then
                If cSelect.RowCount > 0 Then
                    For Each Row As DataRow In cSelect.Data.Rows

                        For Each _Rows As WELVAVEX.AccesoTablas.TRegComisionRango In pRangos
                            ' Compares text forms so that the stored value and the object's
                            ' property match whatever their numeric types are, e.g. "5" equals
                            ' "5".
                            If Row("Id").ToString() = _Rows.Rango_Id.ToString() Then
                                _Interar = False
                                Exit For
                            End If
                        Next
                        If _Interar Then
                            If _Rangos = "" Then
                                _Rangos = Row("Id").ToString()
                            Else
                                _Rangos = _Rangos & "," & Row("Id").ToString()
                            End If
                        End If
                        _Interar = True
                    Next

                    If _Rangos <> "" Then
                        If Not Eliminar_Rangos_Definicion(_Rangos) Then
                            Throw New Exception(Me._MsgError)
                        End If
                    End If

                End If
            Else
                Throw New Exception(cSelect.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Verificar_Rangos_Eliminados")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
