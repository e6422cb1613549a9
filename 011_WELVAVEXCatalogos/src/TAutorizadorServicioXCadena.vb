' Inserts, updates, deletes and reads rows of the Autorizador_Servicio_x_Cadena table, keyed by
' company, authorizer and chain, with columns such as user, key, URL, terminal, bank, agency,
' channel and timeouts. Callers fill the record exposed by Col and then call Insert, Modify,
' Remove or ListKey. Each of these builds a statement with the query-builder classes on
' Me._Transaccion.Conexion. The key-based reads put their rows in the inherited dataset, and
' Record_Load copies the first row back into Col, while Lista returns a list of separate record
' objects. Errors never escape: each method logs through Save_Msg, keeps the text in _MsgError,
' and returns False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Data.SqlClient

''' <summary>
''' Table manager for a single table, where the three columns Emp_Id, Autorizador_Id and Cadena_Id
''' together identify one row in every write and in ListKey.
''' </summary>
Public Class TAutorizadorServicioXCadena
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record that serves two roles: it is the input for writes and key lookups, and the
    ''' output of Record_Load. It starts as a new instance, so Col never returns Nothing unless a
    ''' caller assigns Nothing to it.
    ''' </summary>
    Private _Cols As New TRegAutorizadorServicioXCadena

    ''' <summary>
    ''' Only passes the connection to TManagerTable. Nothing in this class reads pConexion again,
    ''' because every query is built on Me._Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Returns the live instance rather than a copy. Values set through it feed the next Insert,
    ''' Modify, Remove or ListKey call, and a later ListKey or List overwrites or reinitializes it.
    ''' </summary>
    Public Overloads Property Col() As TRegAutorizadorServicioXCadena
        Get
            Return _Cols

        End Get
        Set(ByVal value As TRegAutorizadorServicioXCadena)

            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column, including the three key columns taken from _Cols. No key is generated
    ''' here (GetNext_Identity returns 0), so the caller must set the full key before calling.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim Q As New TInsert(Me._Transaccion.Conexion)

            With Q
                .Table = "Autorizador_Servicio_x_Cadena"
                .Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                .Into("Autorizador_Id", New TValue(Me._Cols.Autorizador_Id))
                .Into("Cadena_Id", New TValue(Me._Cols.Cadena_Id))
                .Into("AxC_Usuario", New TValue(Me._Cols.Autorizador_Usuario))
                .Into("AxC_Clave", New TValue(Me._Cols.Autorizador_Clave))
                .Into("AxC_URL", New TValue(Me._Cols.Autorizador_URL))
                .Into("AxC_Terminal", New TValue(Me._Cols.Autorizador_Terminal))
                .Into("AxC_Banco", New TValue(Me._Cols.Autorizador_Banco))
                .Into("AxC_Agencia", New TValue(Me._Cols.Autorizador_Agencia))
                .Into("AxC_Canal", New TValue(Me._Cols.Autorizador_Canal))
                .Into("AxC_Activo", New TValue(Me._Cols.Autorizador_Activo))
                ' The timestamp comes from the application clock via Now. Whatever
                ' Fec_Actualizacion holds in _Cols is ignored on both Insert and Modify.
                .Into("AxC_Fec_Actualizacion", New TValue(Now))
                .Into("AXC_TimeOut", New TValue(Me._Cols.Autorizador_TimeOut))
                .Into("AXC_Intentos_TimeOut", New TValue(Me._Cols.Autorizador_Intentos_TimeOut))
                ' This insert and Modify both write AxC_Activa_Confirmacion_Recargas.
                .Into("AxC_Activa_Confirmacion_Recargas", New TValue(Me._Cols.Autorizador_Activa_Confirmacion_Recargas))
                .Into("AxC_URL_Paquetes", New TValue(Me._Cols.Autorizador_URL_Paquetes))
                ' A False result from Execute is the builder's own error path. Its message is
                ' copied to _MsgError so a caller can read the reason after Insert returns False.
                If .Execute Then
                    Insert = True
                Else
                    Call Save_Msg(Me, Q.MSG_Error, "Insert")
                    _MsgError = Q.MSG_Error
                    Insert = False
                End If
            End With
        Catch ex As Exception
            ' Exceptions thrown while building or running the statement take the same path as an
            ' Execute failure, so callers only ever see False, never an exception.
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try

    End Function

    ''' <summary>
    ''' Updates every non-key column. The key columns appear only in the Where clause, so a row's
    ''' key cannot be changed through Modify; changing a key means calling Remove and then Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Q As New TUpdate(Me._Transaccion.Conexion)

            With Q
                .Table = "Autorizador_Servicio_x_Cadena"
                .SetValue("AxC_Usuario", New TValue(Me._Cols.Autorizador_Usuario))
                .SetValue("AxC_Clave", New TValue(Me._Cols.Autorizador_Clave))
                .SetValue("AxC_URL", New TValue(Me._Cols.Autorizador_URL))
                .SetValue("AxC_Terminal", New TValue(Me._Cols.Autorizador_Terminal))
                .SetValue("AxC_Banco", New TValue(Me._Cols.Autorizador_Banco))
                .SetValue("AxC_Agencia", New TValue(Me._Cols.Autorizador_Agencia))
                .SetValue("AxC_Canal", New TValue(Me._Cols.Autorizador_Canal))
                .SetValue("AxC_Activo", New TValue(Me._Cols.Autorizador_Activo))
                .SetValue("AxC_Fec_Actualizacion", New TValue(Now))
                .SetValue("AXC_TimeOut", New TValue(Me._Cols.Autorizador_TimeOut))
                .SetValue("AXC_Intentos_TimeOut", New TValue(Me._Cols.Autorizador_Intentos_TimeOut))
                .SetValue("AxC_Activa_Confirmacion_Recargas", New TValue(Me._Cols.Autorizador_Activa_Confirmacion_Recargas))
                .SetValue("AxC_URL_Paquetes", New TValue(Me._Cols.Autorizador_URL_Paquetes))

                ' The three equality filters together match the full key, so only the row
                ' identified by the current _Cols values is updated.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))
                .Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena_Id))

                If .Execute Then
                    Modify = True
                Else
                    ' Logged under the label "Update", not the method name "Modify", so log
                    ' searches must use that label.
                    Call Save_Msg(Me, Q.MSG_Error, "Update")
                    _MsgError = Q.MSG_Error
                    Modify = False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes using the same three key filters as Modify. Only Emp_Id, Autorizador_Id and
    ''' Cadena_Id in _Cols need to be set before calling.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Q As New TDelete(Me._Transaccion.Conexion)

            With Q
                .Table = "Autorizador_Servicio_x_Cadena"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))
                .Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena_Id))
                If .Execute Then
                    Remove = True
                Else
                    Call Save_Msg(Me, Q.MSG_Error, "Remove")
                    _MsgError = Q.MSG_Error
                    Remove = False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove = False
        End Try

    End Function

    ''' <summary>
    ''' Loads one row by its full key into Col. For example, with Emp_Id 1, Autorizador_Id 5 and
    ''' Cadena_Id 3 set, a match fills every field of Col and returns True.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "AxC_Usuario"))
                .Selected(New TField("A", "AxC_Clave"))
                .Selected(New TField("A", "AxC_URL"))
                .Selected(New TField("A", "AxC_Terminal"))
                .Selected(New TField("A", "AxC_Banco"))
                .Selected(New TField("A", "AxC_Agencia"))
                .Selected(New TField("A", "AxC_Canal"))
                .Selected(New TField("A", "AxC_Activo"))
                .Selected(New TField("A", "AxC_Fec_Actualizacion"))
                .Selected(New TField("A", "AXC_TimeOut"))
                .Selected(New TField("A", "AXC_Intentos_TimeOut"))
                .Selected(New TField("A", "AxC_Activa_Confirmacion_Recargas"))
                .Selected(New TField("A", "AxC_URL_Paquetes"))
                ' Reads the assignment table only, with no join, so Cadena_Nombre is not selected
                ' and Col does not receive a chain name from this method.
                .From(New TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Cadena_Id))
                If .Open Then
                    ' A query that runs but finds nothing is handled apart from a query error, yet
                    ' both return False. Callers tell them apart through _Eof (True only when
                    ' there are no rows) or through _MsgError ("No hay datos").
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs before the new table is added. Record_Load reads
                        ' Tables(0).Rows(0), so this query's result has to be the dataset's first
                        ' table.
                        Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()
                        ListKey = True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        ' On a miss, Col is reset so it does not keep values from an earlier
                        ' lookup that could be mistaken for a match.
                        Me._Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    Call Save_Msg(Me, Q.MSG_Error, "ListKey")
                    _MsgError = Q.MSG_Error
                    ListKey = False
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function


    ''' <summary>
    ''' Fills the inherited dataset with the matching rows joined to the Cadena table, plus
    ''' Cadena_Nombre, for browsing. Unlike ListKey, it does not load a row into Col.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "AxC_Usuario"))
                .Selected(New TField("A", "AxC_Clave"))
                .Selected(New TField("A", "AxC_URL"))
                .Selected(New TField("A", "AxC_Terminal"))
                .Selected(New TField("A", "AxC_Banco"))
                .Selected(New TField("A", "AxC_Agencia"))
                .Selected(New TField("A", "AxC_Canal"))
                .Selected(New TField("A", "AxC_Activo"))
                .Selected(New TField("A", "AxC_Fec_Actualizacion"))

                .Selected(New TField("B", "Cadena_Nombre"))
                .Selected(New TField("A", "AXC_TimeOut"))
                .Selected(New TField("A", "AXC_Intentos_TimeOut"))
                .Selected(New TField("A", "AxC_Activa_Confirmacion_Recargas"))

                .From(New TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .From(New TFrom("Cadena", "B", True))
                ' These two field-to-field filters form an inner join on company and chain. An
                ' assignment row whose Cadena_Id has no Cadena row for the same company is left
                ' out of the result.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' Param.TipoFiltro chooses the filter. With TParam.Cod_Autorizador, Empresa 1 and
                ' Autorizador 5, only authorizer 5's rows in company 1 come back. With any other
                ' filter type, every authorizer's rows for company 1 come back.
                If Param.TipoFiltro = TParam.Cod_Autorizador Then
                    .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
                End If

            End With

            If Q.Open Then
                ' Unlike ListKey, zero rows still counts as success: _Eof becomes True and List
                ' returns True. Col is initialized in both cases, so results must be read from
                ' _Data, not from Col.
                Me._Eof = Q.RowCount <= 0
                Clear()
                Me._Data.Tables.Add(Q.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                List = True
            Else
                Call Save_Msg(Me, Q.MSG_Error, "List")
                _MsgError = Q.MSG_Error
                List = False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same joined query as List, with AxC_URL_Paquetes added. It returns new record
    ''' objects and leaves _Data, _Eof and Col untouched.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAutorizadorServicioXCadena)

        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)
            Dim resultado As New List(Of TRegAutorizadorServicioXCadena)

            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "AxC_Usuario"))
                .Selected(New TField("A", "AxC_Clave"))
                .Selected(New TField("A", "AxC_URL"))
                .Selected(New TField("A", "AxC_Terminal"))
                .Selected(New TField("A", "AxC_Banco"))
                .Selected(New TField("A", "AxC_Agencia"))
                .Selected(New TField("A", "AxC_Canal"))
                .Selected(New TField("A", "AxC_Activo"))
                .Selected(New TField("A", "AxC_Fec_Actualizacion"))

                .Selected(New TField("B", "Cadena_Nombre"))
                .Selected(New TField("A", "AXC_TimeOut"))
                .Selected(New TField("A", "AXC_Intentos_TimeOut"))
                .Selected(New TField("A", "AxC_Activa_Confirmacion_Recargas"))
                .Selected(New TField("A", "AxC_URL_Paquetes"))

                .From(New TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .From(New TFrom("Cadena", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Cod_Autorizador Then
                    .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
                End If

            End With

            If Q.Open Then

                ' Rows are cast to Object and read late-bound by column name, building one new
                ' record per row in the order the query returns them. When the query returns no
                ' rows, the result is an empty list.
                resultado = Q.Data.Rows.Cast(Of Object).Select(Function(A)
                                                                   Dim reg As New TRegAutorizadorServicioXCadena
                                                                   reg.Emp_Id = A("Emp_Id")
                                                                   reg.Autorizador_Id = A("Autorizador_Id")
                                                                   reg.Cadena_Id = A("Cadena_Id")
                                                                   reg.Autorizador_Usuario = A("AxC_Usuario")
                                                                   reg.Autorizador_Clave = A("AxC_Clave")
                                                                   reg.Autorizador_URL = A("AxC_URL")
                                                                   reg.Autorizador_Terminal = A("AxC_Terminal")
                                                                   reg.Autorizador_Banco = A("AxC_Banco")
                                                                   reg.Autorizador_Agencia = A("AxC_Agencia")
                                                                   reg.Autorizador_Canal = A("AxC_Canal")
                                                                   reg.Autorizador_Activo = A("AxC_Activo")
                                                                   reg.Fec_Actualizacion = A("AxC_Fec_Actualizacion")
                                                                   reg.Cadena_Nombre = A("Cadena_Nombre")
                                                                   reg.Autorizador_TimeOut = A("AXC_TimeOut")
                                                                   reg.Autorizador_Intentos_TimeOut = A("AXC_Intentos_TimeOut")
                                                                   reg.Autorizador_Activa_Confirmacion_Recargas = A("AxC_Activa_Confirmacion_Recargas")
                                                                   reg.Autorizador_URL_Paquetes = A("AxC_URL_Paquetes")
                                                                   Return reg
                                                               End Function).ToList


            Else
                ' Throwing sends an open failure into the Catch below, so builder errors and
                ' runtime exceptions share the same logging and the same Nothing result.
                Throw New Exception(Q.MSG_Error)
            End If
            Return resultado

        Catch ex As Exception
            ' The log label is the exception's Source, not a fixed method name as in the other
            ' methods.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Nothing signals an error, while an empty list means no matching rows. Callers must
            ' check for Nothing before iterating over the result.
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Looks up by company and authorizer only, without Cadena_Id. It requires AxC_Activo = 1 and
    ''' limits the result to one row with Top 1. After a True result, Col.Cadena_Id shows which
    ''' chain was picked. No ordering is set, so when several active rows exist, this code does not
    ''' fix which one comes back.
    ''' </summary>
    Public Function ListKey_WinServices() As Boolean

        Try
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            With Q
                .Top = 1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Cadena_Id"))
                .Selected(New TField("A", "AxC_Usuario"))
                .Selected(New TField("A", "AxC_Clave"))
                .Selected(New TField("A", "AxC_URL"))
                .Selected(New TField("A", "AxC_Terminal"))
                .Selected(New TField("A", "AxC_Banco"))
                .Selected(New TField("A", "AxC_Agencia"))
                .Selected(New TField("A", "AxC_Canal"))
                .Selected(New TField("A", "AxC_Activo"))
                .Selected(New TField("A", "AxC_Fec_Actualizacion"))
                .Selected(New TField("A", "AXC_TimeOut"))
                .Selected(New TField("A", "AXC_Intentos_TimeOut"))
                .Selected(New TField("A", "AxC_Activa_Confirmacion_Recargas"))
                .Selected(New TField("A", "AxC_URL_Paquetes"))

                .From(New TFrom("Autorizador_Servicio_x_Cadena", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Autorizador_Id))
                ' Compares the active flag with the integer 1, so rows with any other AxC_Activo
                ' value are never returned.
                .Where(New TField("A", "AxC_Activo"), OperadoresFiltros.Igual, New TValue(1))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()
                        ListKey_WinServices = True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        ListKey_WinServices = False
                    End If
                Else
                    ' Unlike ListKey, a failed open throws into the Catch. The outcome is still
                    ' False with the message in _MsgError, logged under "ListKey", the same label
                    ' ListKey uses.
                    Throw New Exception(Q.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey_WinServices = False
        End Try
    End Function

    ''' <summary>
    ''' Initializes Col and then copies only the first row of the first table into it, ignoring any
    ''' other rows. Every caller here runs it only after confirming RowCount &gt; 0, since Rows(0)
    ''' needs at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Autorizador_Id = .Item("Autorizador_Id")
            Me._Cols.Cadena_Id = .Item("Cadena_Id")
            Me._Cols.Autorizador_Usuario = .Item("AxC_Usuario")
            Me._Cols.Autorizador_Clave = .Item("AxC_Clave")
            Me._Cols.Autorizador_URL = .Item("AxC_URL")
            Me._Cols.Autorizador_URL_Paquetes = .Item("AxC_URL_Paquetes")
            Me._Cols.Autorizador_Terminal = .Item("AxC_Terminal")
            Me._Cols.Autorizador_Banco = .Item("AxC_Banco")
            Me._Cols.Autorizador_Agencia = .Item("AxC_Agencia")
            Me._Cols.Autorizador_Canal = .Item("AxC_Canal")
            Me._Cols.Autorizador_Activo = .Item("AxC_Activo")
            Me._Cols.Fec_Actualizacion = .Item("AxC_Fec_Actualizacion")
            Me._Cols.Autorizador_TimeOut = .Item("AXC_TimeOut")
            Me._Cols.Autorizador_Intentos_TimeOut = .Item("AXC_Intentos_TimeOut")
            Me._Cols.Autorizador_Activa_Confirmacion_Recargas = .Item("AxC_Activa_Confirmacion_Recargas")
        End With
    End Sub

    ''' <summary>
    ''' Returns 0 because callers supply the key in _Cols and Insert writes all three key columns
    ''' explicitly.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
