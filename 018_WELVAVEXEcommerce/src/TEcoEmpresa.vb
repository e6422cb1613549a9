' Maps rows of the Eco_Empresa table to the TRegEcoEmpresa record held in Col, building each SQL
' statement from TInsert, TUpdate, TDelete or TQuery objects bound to the current transaction's
' connection. Insert gives the record a new key from GetNext_Identity, Modify and Remove act on
' the row whose Emp_Id equals Col.Empresa_Id, and ListKey loads that row back into Col through
' Record_Load. List and Lista return summaries, and Empresa_InsertaLDCOM brings the table in line
' with an incoming company list. The data methods other than Record_Load and GetNext_Identity
' catch failures, log them through Save_Msg and keep the text in _MsgError, returning False or
' Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TEcoEmpresa
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Declaraciones"

    ''' <summary>
    ''' Working record shared by the methods: Insert, Modify and Remove read their values and key
    ''' from it, ListKey fills it through Record_Load, and List or an empty ListKey reset it with
    ''' Initialize.
    ''' </summary>
    Private _Cols As TRegEcoEmpresa
    ''' <summary>
    ''' Only stored and returned by the Usuario property; none of the data methods here read it.
    ''' </summary>
    Private _Usuario As TRegSegUsuario

#End Region


#Region "Constructor"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Creating an empty record here lets the data methods use _Cols right after construction
        ' without the caller first setting Col.
        Me._Cols = New TRegEcoEmpresa
    End Sub

#End Region


#Region "Propiedades"
    Public Property Col() As TRegEcoEmpresa
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegEcoEmpresa)
            ' Replacing the record changes what the next Insert, Modify, Remove or ListKey call
            ' reads, because they all go through _Cols.
            Me._Cols = value
        End Set
    End Property

    Public Property Usuario() As TRegSegUsuario
        Get
            Return Me._Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            Me._Usuario = value
        End Set
    End Property


#End Region


#Region "Metodos Generador"
    ''' <summary>
    ''' Writes Col as a new row under a freshly computed key; Calendario_Id and Emp_Estado are not
    ''' among the columns written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try


            Dim Insertar As New TInsert(Me._Transaccion.Conexion)

            ' The key is stored in Col before the statement runs, so after a successful call the
            ' caller can read the new Emp_Id from Col; if GetNext_Identity throws, the Catch below
            ' turns it into a False result.
            Me._Cols.Empresa_Id = Me.GetNext_Identity()

            Insertar.Table = "Eco_Empresa"
            Insertar.Into("Emp_Id", New TValue(Me._Cols.Empresa_Id))
            Insertar.Into("Emp_Nombre", New TValue(Me._Cols.Nombre))
            Insertar.Into("Emp_Cedula", New TValue(Me._Cols.Cedula))
            Insertar.Into("Emp_Direccion", New TValue(Me._Cols.Direccion))
            Insertar.Into("Emp_Email", New TValue(Me._Cols.Email))
            Insertar.Into("Emp_Fax", New TValue(Me._Cols.Fax))
            Insertar.Into("Emp_Telefono", New TValue(Me._Cols.Telefono))
            Insertar.Into("Emp_Site", New TValue(Me._Cols.Site))
            Insertar.Into("Emp_Mision", New TValue(Me._Cols.Mision))
            Insertar.Into("Emp_Razon_Social", New TValue(Me._Cols.Razon_Social))
            Insertar.Into("Emp_Nombre_Comercial", New TValue(Me._Cols.Nombre_Comercial))
            Insertar.Into("Emp_Facebook", New TValue(Me._Cols.Facebook))
            Insertar.Into("Emp_Youtube", New TValue(Me._Cols.Youtube))
            Insertar.Into("Emp_Instagram", New TValue(Me._Cols.Instagram))
            Insertar.Into("Emp_Twitter", New TValue(Me._Cols.Twitter))
            Insertar.Into("Emp_Pinterest", New TValue(Me._Cols.Pinterest))
            ' The update timestamp comes from the local clock at the moment of the call, not from
            ' any value in Col.
            Insertar.Into("Emp_Fecha_Actualizacion", New TValue(Now))

            If Not Insertar.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insertar.MSG_Error, "Insert")
                Me._MsgError = Insertar.MSG_Error
                Return False
            End If

            Return True

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every listed column of one row with the values in Col; success reflects only
    ''' Execute, since the affected row count is not examined here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Update As New TUpdate(Me._Transaccion.Conexion)

            Update.Table = "Eco_Empresa"
            Update.SetValue("Emp_Nombre", New TValue(Me._Cols.Nombre))
            Update.SetValue("Emp_Cedula", New TValue(Me._Cols.Cedula))
            Update.SetValue("Emp_Direccion", New TValue(Me._Cols.Direccion))
            Update.SetValue("Emp_Email", New TValue(Me._Cols.Email))
            Update.SetValue("Emp_Fax", New TValue(Me._Cols.Fax))
            Update.SetValue("Emp_Telefono", New TValue(Me._Cols.Telefono))
            Update.SetValue("Emp_Site", New TValue(Me._Cols.Site))
            Update.SetValue("Emp_Mision", New TValue(Me._Cols.Mision))
            Update.SetValue("Emp_Razon_Social", New TValue(Me._Cols.Razon_Social))
            Update.SetValue("Emp_Nombre_Comercial", New TValue(Me._Cols.Nombre_Comercial))
            Update.SetValue("Emp_Facebook", New TValue(Me._Cols.Facebook))
            Update.SetValue("Emp_Youtube", New TValue(Me._Cols.Youtube))
            Update.SetValue("Emp_Instagram", New TValue(Me._Cols.Instagram))
            Update.SetValue("Emp_Twitter", New TValue(Me._Cols.Twitter))
            Update.SetValue("Emp_Pinterest", New TValue(Me._Cols.Pinterest))
            Update.SetValue("Emp_Fecha_Actualizacion", New TValue(Now))

            ' Col.Empresa_Id selects the row, so it must already hold the key, for example from an
            ' earlier Insert or ListKey.
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa_Id))

            If Not Update.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modify")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

            Return True

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes the single row whose key equals Col.Empresa_Id; Col itself is left unchanged
    ''' afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim Delete As New TDelete(Me._Transaccion.Conexion)

            Delete.Table = "Eco_Empresa"
            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa_Id))

            If Not Delete.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Remove")
                Me._MsgError = Delete.MSG_Error
                Return False
            End If

            Return True

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row whose key is Col.Empresa_Id into Col; the selected columns must include every
    ''' column that Record_Load reads, which is why Calendario_Id is listed here.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            Sql.Selected(New TField("Emp_Id"))
            Sql.Selected(New TField("Calendario_Id"))
            Sql.Selected(New TField("Emp_Nombre"))
            Sql.Selected(New TField("Emp_Cedula"))
            Sql.Selected(New TField("Emp_Direccion"))
            Sql.Selected(New TField("Emp_Email"))
            Sql.Selected(New TField("Emp_Fax"))
            Sql.Selected(New TField("Emp_Telefono"))
            Sql.Selected(New TField("Emp_Site"))
            Sql.Selected(New TField("Emp_Mision"))
            Sql.Selected(New TField("Emp_Razon_Social"))
            Sql.Selected(New TField("Emp_Nombre_Comercial"))
            Sql.Selected(New TField("Emp_Facebook"))
            Sql.Selected(New TField("Emp_Youtube"))
            Sql.Selected(New TField("Emp_Instagram"))
            Sql.Selected(New TField("Emp_Twitter"))
            Sql.Selected(New TField("Emp_Pinterest"))
            Sql.Selected(New TField("Emp_Fecha_Actualizacion"))

            Sql.From(New TFrom("Eco_Empresa", "A", True))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa_Id))

            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0).Rows(0), so the new result must be the first
                    ' table in _Data; the RowCount check above ensures that row exists.
                    Me._Data.Tables.Add(Sql.Data)

                    Me.Record_Load()
                    Return True
                Else
                    ' No matching row also returns False, like a query error; callers tell the two
                    ' apart by Eof being True and by the error text, and Col is reset so no stale
                    ' values remain.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Fills _Data with an Id, Nombre, Cédula and Razón summary ordered by name; a TipoFiltro of Id
    ''' filters by exact key, Nombre uses the Parecido operator, and any other filter type returns
    ''' every row.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("A", "Emp_Id", "Id"))
            Consulta.Selected(New TField("A", "Emp_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Emp_Cedula", "Cédula"))
            Consulta.Selected(New TField("A", "Emp_Razon_Social", "Razón"))
            Consulta.From(New TFrom("Eco_Empresa", "A", True))

            If Param.TipoFiltro = TParam.Id Then
                Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Consulta.Where(New TField("A", "Emp_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Consulta.OrdenBy("A", "Emp_Nombre", TipoOrden.Ascendente)

            If Consulta.Open() Then
                ' An empty result still returns True, with Eof set to True; Col is reset because
                ' these summary rows are not loaded into it.
                Me._Eof = (Consulta.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Consulta.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "List")
                Me._MsgError = Consulta.MSG_Error
                Return False
            End If
        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try
    End Function

#End Region


#Region "Metodos"



    ''' <summary>
    ''' Builds a list of records holding only Id, Nombre and Cedula; the aliases selected below must
    ''' match the names read from each row.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoEmpresa)
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Dim _List As New List(Of TRegEcoEmpresa)
            Dim reg As TRegEcoEmpresa

            Sql.Selected(New TField("A", "Emp_Id", "Id"))
            Sql.Selected(New TField("A", "Emp_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Emp_Cedula", "Cedula"))
            Sql.From(New TFrom("Eco_Empresa", "A", True))

            If Sql.Open() Then
                If Sql.RowCount > 0 Then
                    For Each fila As DataRow In Sql.Data.Rows
                        reg = New TRegEcoEmpresa
                        reg.Empresa_Id = fila("Id")
                        reg.Nombre = fila("Nombre")
                        reg.Cedula = fila("Cedula")

                        _List.Add(reg)
                    Next
                Else
                    ' Nothing is returned both for an empty table and, in the Else branch, for a
                    ' failed query, so the result alone does not separate these cases; a list is
                    ' returned only when at least one row exists.
                    Return Nothing
                End If
            Else : Return Nothing
            End If

            Return _List

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Synchronises the table with an external list: every active row is first marked inactive,
    ''' then each incoming company is updated by its Emp_Id or inserted if absent, ending up active.
    ''' With active ids 1, 2 and 3 and a list holding 2 and 5, rows 1 and 3 become I, row 2 is
    ''' updated to A, and 5 is inserted as A.
    ''' </summary>
    Public Function Empresa_InsertaLDCOM(ByVal pListaEmpresa As List(Of TRegEmpresa)) As Boolean


        Try

            Dim Update As New TUpdate(Me._Transaccion.Conexion)

            Update.Clear()

            Update.SetValue("Emp_Estado", New TValue("I"))
            Update.Table = "Eco_Empresa"
            ' Only rows currently marked A are switched to I, so rows that are not in the list
            ' stay inactive after the loop.
            Update.Where(New TField("Emp_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If Not Update.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Articulo_InsertaLDCOM")
                Me._MsgError = Update.MSG_Error
                Return False
            End If

            For Each dr As TRegEmpresa In pListaEmpresa

                ' The same TUpdate is reused for each item; Clear is called first so the table,
                ' values and filter from the previous iteration do not carry over.
                Update.Clear()
                Update.Table = "Eco_Empresa"
                Update.SetValue("Calendario_Id", New TValue(dr.Calendario_Id))
                Update.SetValue("Emp_Nombre", New TValue(dr.Nombre))
                Update.SetValue("Emp_Cedula", New TValue(dr.Cedula))
                Update.SetValue("Emp_Direccion", New TValue(dr.Direccion))
                Update.SetValue("Emp_Email", New TValue(dr.Email))
                Update.SetValue("Emp_Fax", New TValue(dr.Fax))
                Update.SetValue("Emp_Telefono", New TValue(dr.Telefono))
                Update.SetValue("Emp_Site", New TValue(dr.Site))
                Update.SetValue("Emp_Mision", New TValue(dr.Mision))
                Update.SetValue("Emp_Razon_Social", New TValue(dr.Razon_Social))
                Update.SetValue("Emp_Nombre_Comercial", New TValue(dr.Nombre_Comercial))
                Update.SetValue("Emp_Estado", New TValue("A"))

                Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dr.Emp_Id))

                If Update.Execute() Then
                    ' Zero affected rows means no row has this Emp_Id, so the company is inserted
                    ' under the external key instead of one from GetNext_Identity.
                    If Update.RowAfected = 0 Then

                        Dim Insert As New TInsert(Me._Transaccion.Conexion)

                        Insert.Table = "Eco_Empresa"
                        Insert.Into("Emp_Id", New TValue(dr.Emp_Id))
                        Insert.Into("Calendario_Id", New TValue(dr.Calendario_Id))
                        Insert.Into("Emp_Nombre", New TValue(dr.Nombre))
                        Insert.Into("Emp_Cedula", New TValue(dr.Cedula))
                        Insert.Into("Emp_Direccion", New TValue(dr.Direccion))
                        Insert.Into("Emp_Email", New TValue(dr.Email))
                        Insert.Into("Emp_Fax", New TValue(dr.Fax))
                        Insert.Into("Emp_Telefono", New TValue(dr.Telefono))
                        Insert.Into("Emp_Site", New TValue(dr.Site))
                        Insert.Into("Emp_Mision", New TValue(dr.Mision))
                        Insert.Into("Emp_Razon_Social", New TValue(dr.Razon_Social))
                        Insert.Into("Emp_Estado", New TValue("A"))
                        Insert.Into("Emp_Nombre_Comercial", New TValue(dr.Nombre_Comercial))

                        If Not Insert.Execute() Then
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "Insert")
                            Me._MsgError = Insert.MSG_Error
                            ' The method stops at the first failing statement, so the deactivation
                            ' and the items processed before it have already run on the
                            ' transaction's connection.
                            Return False
                        End If

                    End If

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modify")
                    Me._MsgError = Update.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch EX As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, EX.Message, EX.Source)
            Me._MsgError = EX.Message
            Return False
        End Try


    End Function

#End Region


#Region "Metodos Privados"

    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col, so it must only run after a
    ''' result with at least one row is in place, as ListKey ensures.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Empresa_Id = .Item("Emp_Id")
            Me._Cols.Calendario_Id = .Item("Calendario_Id")
            Me._Cols.Nombre = .Item("Emp_Nombre")
            Me._Cols.Cedula = .Item("Emp_Cedula")
            Me._Cols.Direccion = .Item("Emp_Direccion")
            Me._Cols.Email = .Item("Emp_Email")
            Me._Cols.Fax = .Item("Emp_Fax")
            Me._Cols.Telefono = .Item("Emp_Telefono")
            Me._Cols.Site = .Item("Emp_Site")
            Me._Cols.Mision = .Item("Emp_Mision")
            Me._Cols.Razon_Social = .Item("Emp_Razon_Social")
            Me._Cols.Nombre_Comercial = .Item("Emp_Nombre_Comercial")
            ' The social network columns may be DBNull and are stored as an empty string in that
            ' case; IIf evaluates both branches, which here are only reads of the same column.
            Me._Cols.Facebook = IIf(Not IsDBNull(.Item("Emp_Facebook")), .Item("Emp_Facebook"), "")
            Me._Cols.Youtube = IIf(Not IsDBNull(.Item("Emp_Youtube")), .Item("Emp_Youtube"), "")
            Me._Cols.Instagram = IIf(Not IsDBNull(.Item("Emp_Instagram")), .Item("Emp_Instagram"), "")
            Me._Cols.Twitter = IIf(Not IsDBNull(.Item("Emp_Twitter")), .Item("Emp_Twitter"), "")
            Me._Cols.Pinterest = IIf(Not IsDBNull(.Item("Emp_Pinterest")), .Item("Emp_Pinterest"), "")

            ' Emp_Nombre is read again with a DBNull guard, so the value left in Col.Nombre is
            ' this one and not the one assigned earlier.
            Me._Cols.Nombre = IIf(Not IsDBNull(.Item("Emp_Nombre")), .Item("Emp_Nombre"), "")

        End With
    End Sub
    ''' <summary>
    ''' Next key is MAX(Emp_Id) + 1. For example, with a maximum of 41 it returns 42. An empty
    ''' table yields a DBNull maximum and returns 1. A failed query throws with the query's
    ''' error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(Me._Transaccion.Conexion)

        Sql.Selected(New TMax(New TField("A", "Emp_Id"), "Maximo"))
        Sql.From(New TFrom("Eco_Empresa", "A", True))

        If Sql.Open Then
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function
#End Region


End Class
