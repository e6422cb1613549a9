' Keeps one Nivel1 record in a TRegNivel1 held in _Cols and moves it to and from the database
' through the TInsert, TUpdate, TDelete and TQuery builders, all on the transaction's connection.
' Rows are keyed by Emp_id together with Nivel1_id, so the writes and ListKey filter on both,
' while the listings filter on Emp_id plus an optional name or id filter. ListKey and List put
' their result into the inherited _Data set, and ListKey then copies the first row into _Cols.
' Failures are logged with Save_Msg, kept in _MsgError and returned as False or Nothing, not
' rethrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES.Metodos

Public Class TNivel1
    Inherits TManagerTable
    ''' <summary>
    ''' The current record. Insert, Modify, Remove and ListKey read their key and values from it,
    ''' and ListKey and List overwrite or reset it.
    ''' </summary>
    Private _Cols As New TRegNivel1

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' The setter replaces the whole object, so later changes made through a reference to the old
    ''' record have no effect on this table.
    ''' </summary>
    Public Property Col() As TRegNivel1
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegNivel1)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Set Emp_id and Nombre on Col before calling. Nivel1_id is overwritten with a freshly
    ''' computed number, so any value already in it is ignored, and the new id can be read from Col
    ''' afterwards.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Tb As TInsert

        Try
            Tb = New TInsert(Me._Transaccion.Conexion)

            Tb.Table = "Nivel1"

            ' This runs inside the Try, so an exception from GetNext_Identity ends up in the Catch
            ' below and Insert returns False.
            Me._Cols.Nivel1_id = Me.GetNext_Identity

            Tb.Into("Emp_id", New TValue(Me._Cols.Emp_id))
            Tb.Into("Nivel1_id", New TValue(Me._Cols.Nivel1_id))
            Tb.Into("Nivel1_Nombre", New TValue(Me._Cols.Nombre))
            ' The update timestamp comes from the local clock through Now, not from the database.
            Tb.Into("Nivel1_Fec_Actualizacion", New TValue(Now))
            If Tb.Execute Then
                Return True
            Else
                Save_Msg(Me, Tb.MSG_Error, "Insert")
                Me._MsgError = Tb.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the timestamp are written. Emp_id and Nivel1_id from Col select the row
    ''' and are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Tb As TUpdate

        Try
            Tb = New TUpdate(Me._Transaccion.Conexion)

            Tb.Table = "Nivel1"

            Tb.SetValue("Nivel1_Nombre", New TValue(Me._Cols.Nombre))
            Tb.SetValue("Nivel1_Fec_Actualizacion", New TValue(Now))
            Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Tb.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
            If Tb.Execute Then
                Return True
            Else
                Save_Msg(Me, Tb.MSG_Error, "Modify")
                Me._MsgError = Tb.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the same two-column key as Modify. Only Emp_id and Nivel1_id of Col are used.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Tb As TDelete

        Try
            Tb = New TDelete(Me._Transaccion.Conexion)

            Tb.Table = "Nivel1"

            Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Tb.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
            If Tb.Execute Then
                Return True
            Else
                Save_Msg(Me, Tb.MSG_Error, "Remove")
                Me._MsgError = Tb.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' On a hit, sets _Eof to False, loads the row into Col and fills Titulo_Nivel1. With no rows,
    ''' sets _Eof, resets Col and returns False with "No hay datos" in _MsgError. A query error also
    ''' returns False, so callers tell the two apart by the message.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Tb As TQuery
        Try

            Tb = New TQuery(Me._Transaccion.Conexion)

            Tb.Selected(New TField("A", "Emp_id"))
            Tb.Selected(New TField("A", "Nivel1_id"))
            Tb.Selected(New TField("A", "Nivel1_Nombre"))

            Tb.From(New TFrom("Nivel1", "A", True))

            Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Tb.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))

            If Tb.Open Then
                If Tb.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0), so the result is added right after Clear and
                    ' becomes the table that Record_Load reads.
                    Me._Data.Tables.Add(Tb.Data)
                    Me.Record_Load()
                    CargarTitulos()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tb.MSG_Error, "ListKey")
                Me._MsgError = Tb.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Data for display with an Id column and a name column, whose caption is the configured
    ''' Nivel1_Name or "Nivel1" if the parameters fail to load. TipoFiltro Nombre adds a Parecido
    ''' match on the name, ID adds an exact id match, and any other value lists the whole company,
    ''' always ordered by name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Tb As TQuery
        Dim CatTB As TParametrosGeneral
        Dim Titulo As String

        Try

            Tb = New TQuery(Me._Transaccion.Conexion)
            CatTB = New TParametrosGeneral(Me._Transaccion.Conexion)
            If CatTB.Load Then
                Titulo = CatTB.Param.Nivel1_Name
            Else
                Titulo = "Nivel1"
            End If

            Tb.Selected(New TField("A", "Nivel1_id", "Id"))
            Tb.Selected(New TField("A", "Nivel1_Nombre", Titulo))

            Tb.From(New TFrom("Nivel1", "A", True))
            Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Tb.Where(New TField("A", "Nivel1_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                Tb.Where(New TField("A", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Tb.OrdenBy(New TField("A", "Nivel1_Nombre"), TipoOrden.Ascendente)

            If Tb.Open Then
                ' Unlike ListKey, an empty result still returns True. For example, a name filter
                ' that matches nothing gives True with _Eof set to True.
                Me._Eof = Tb.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Tb.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tb.MSG_Error, "List")
                Me._MsgError = Tb.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query as List but returns typed records that carry only Nivel1_id and Nombre.
    ''' A query that fails to open throws into the Catch, so the caller gets Nothing, while an empty
    ''' result gives an empty list.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel1)

        Dim Mylist As New List(Of TRegNivel1)
        Dim Tb As TQuery
        Dim CatTB As TParametrosGeneral
        Dim Titulo As String

        Try
            Tb = New TQuery(Me._Transaccion.Conexion)
            CatTB = New TParametrosGeneral(Me._Transaccion.Conexion)
            If CatTB.Load Then
                Titulo = CatTB.Param.Nivel1_Name
            Else
                Titulo = "Nivel1"
            End If

            Tb.Selected(New TField("A", "Nivel1_id", "Id"))
            Tb.Selected(New TField("A", "Nivel1_Nombre", "Nivel"))

            Tb.From(New TFrom("Nivel1", "A", True))
            Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Tb.Where(New TField("A", "Nivel1_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                Tb.Where(New TField("A", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Tb.OrdenBy(New TField("A", "Nivel1_Nombre"), TipoOrden.Ascendente)

            If Tb.Open Then
                ' The name column uses the fixed alias "Nivel" so this mapping can always find it,
                ' whatever caption is configured.
                Mylist = (From A In Tb.Data.Rows Select New TRegNivel1 With {.Nivel1_id = A("Id"), .Nombre = A("Nivel")}).ToList
            Else
                Throw New Exception(Tb.MSG_Error)
            End If
            Return Mylist
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every row of one company, unfiltered and unordered, with Emp_id filled in. Gives an
    ''' empty list when nothing matches and Nothing when the query fails or throws. Only the
    ''' exception path sets _MsgError.
    ''' </summary>
    Public Function Nivel1_ListaEcommerce(ByVal pEmp_Id As Integer) As List(Of TRegNivel1)

        Dim sql As TQuery
        Dim LstNiv1 As New List(Of TRegNivel1)
        Try

            sql = New TQuery(Me._Transaccion.Conexion)

            sql.Selected(New TField("A", "Emp_id", "EmpId"))
            sql.Selected(New TField("A", "Nivel1_id", "Id"))
            sql.Selected(New TField("A", "Nivel1_Nombre", "Nombre"))
            sql.From(New TFrom("Nivel1", "A", True))
            sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If sql.Open Then
                If sql.RowCount > 0 Then
                    LstNiv1 = (From A In sql.Data.Rows Select New TRegNivel1 With {.Emp_id = A("EmpId"), .Nivel1_id = A("Id"), .Nombre = A("Nombre")}).ToList
                End If
            Else
                LstNiv1 = Nothing
            End If
            Return LstNiv1
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table into Col after Initialize, turning a null name into
    ''' an empty string. At least one row must exist, which ListKey ensures by checking RowCount
    ''' first.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim RowDB As DataRow

        Me._Cols.Initialize()
        RowDB = Me._Data.Tables(0).Rows(0)
        Me._Cols.Emp_id = RowDB.Item("Emp_id")
        Me._Cols.Nivel1_id = RowDB.Item("Nivel1_id")
        Me._Cols.Nombre = IIf(Not IsDBNull(RowDB.Item("Nivel1_Nombre")), RowDB.Item("Nivel1_Nombre"), "")

        RowDB = Nothing
    End Sub

    ''' <summary>
    ''' The next number is the highest Nivel1_id for the current Emp_id plus one, counted per
    ''' company. A company with no rows gets 1, and a query that fails to open throws. There is no Try
    ''' here, so exceptions reach the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tb As TQuery
        Tb = New TQuery(Me._Transaccion.Conexion)

        ' For example, existing ids 1, 2 and 5 for the company give a maximum of 5 and a next id
        ' of 6, so gaps are not reused.
        Tb.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))

        Tb.From(New TFrom("Nivel1", "A", True))
        Tb.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))

        If Tb.Open Then
            ' MAX over no rows still returns one row holding null, which is why Rows(0) can be
            ' read here for a company with no rows.
            If IsDBNull(Tb.Data.Rows(0).Item("Maximo")) Then Return 1
            Return Tb.Data.Rows(0).Item("Maximo") + 1
        Else
            Throw New Exception(Tb.MSG_Error)
        End If

    End Function


    ''' <summary>
    ''' Sets Col.Titulo_Nivel1 to the configured caption, or to "Nivel1" if the parameters fail to
    ''' load. ListKey calls it after Record_Load, so the caption is set on the freshly loaded
    ''' record.
    ''' </summary>
    Private Sub CargarTitulos()

        Dim CatTB As TParametrosGeneral
        CatTB = New TParametrosGeneral(Me._Transaccion.Conexion)
        If CatTB.Load Then
            Me._Cols.Titulo_Nivel1 = CatTB.Param.Nivel1_Name
        Else
            Me._Cols.Titulo_Nivel1 = "Nivel1"
        End If
    End Sub

End Class
