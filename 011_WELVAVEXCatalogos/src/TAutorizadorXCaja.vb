' Maintains rows of Autorizador_X_Caja, each linking a company's authorizer to a branch register
' and a card operation, with a register code and terminal, and answers lookups that join these
' rows to Autorizador_Tarjeta and its operation, card and branch tables. A caller fills Col with
' the key and values, then calls Insert, Modify, Remove or ListKey, which build SQL through
' TInsert, TUpdate, TDelete or TQuery on _Transaccion.Conexion. The list and terminal lookups
' replace the tables in _Data with their result, set _Eof from the row count and reset Col. Each
' public method that runs SQL catches its own errors, logs them with Save_Msg, copies the text to
' _MsgError and returns False.
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


''' <summary>
''' Authorizers split on Autorizador_Terminal_Operacion: with 0 a register has one terminal for the
''' authorizer, and with 1 the register's rows are told apart by Tarjeta_Operacion_Id. Several
''' methods below build one query for each kind. State such as _Data, _Eof and _MsgError is
''' overwritten by each call, so read results before the next call.
''' </summary>
Public Class TAutorizadorXCaja
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the current row. Insert, Modify, Remove, ListKey and ValidarInsert take their key and
    ''' values from it, and Record_Load fills it from the first row ListKey reads.
    ''' </summary>
    Private _Cols As New TRegAutorizadorXCaja
    ''' <summary>
    ''' Only Remove touches this object, and only to set its Concepto to the class name.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL


    ''' <summary>
    ''' The connection goes to TManagerTable. Every query here is built on _Transaccion.Conexion, so
    ''' statements share whatever transaction that object holds.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Callers set the key parts here before a write or ListKey. The list and terminal lookups call
    ''' Initialize on it, so values set before them are lost.
    ''' </summary>
    Public Property Col() As TRegAutorizadorXCaja
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAutorizadorXCaja)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Works as an upsert on the five-part key Emp_Id, Autorizador_Id, Suc_Id, Caja_Id,
    ''' Tarjeta_Operacion_Id. A new key is inserted with all seven columns; an existing key is sent
    ''' to Modify, which rewrites only the code, terminal and timestamp.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' ValidarInsert throws when its lookup fails, and the Catch below turns that into a
            ' False return with the message in _MsgError.
            If ValidarInsert() Then
                Dim _sql As New TInsert(_Transaccion.Conexion)
                _sql.Table = "Autorizador_X_Caja"

                _sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                _sql.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                _sql.Into("Suc_Id", New TValue(_Cols.Suc_id))
                _sql.Into("Caja_Id", New TValue(_Cols.Caja_id))
                _sql.Into("AxC_Caja_Codigo", New TValue(_Cols.AxC_Caja_Codigo))
                _sql.Into("AxC_Caja_Terminal", New TValue(_Cols.AxC_Caja_Terminal))
                ' The Col property is Operacion_Id, but the column it fills is
                ' Tarjeta_Operacion_Id, the fifth key part.
                _sql.Into("Tarjeta_Operacion_Id", New TValue(_Cols.Operacion_Id))

                ' The stamp uses the application machine's clock, not the database server's.
                ' Modify writes it the same way, so it records the last write of either kind.
                _sql.Into("AxC_Fec_Actualizacion", New TValue(Now))

                If _sql.Execute Then
                    Return True
                Else
                    ' The third argument names the method in the log. The Catch blocks pass
                    ' ex.Source instead.
                    Save_Msg(Me, _sql.MSG_Error, "Insert")
                    _MsgError = _sql.MSG_Error
                    Return False
                End If
            Else
                Return Modify()

            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Changes only AxC_Caja_Codigo, AxC_Caja_Terminal and the timestamp, on the row matched by all
    ''' five key parts. A key that matches no row still reaches the Execute check, so the outcome
    ''' depends on how TUpdate reports zero affected rows.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _sql As New TUpdate(_Transaccion.Conexion)
            _sql.Table = "Autorizador_X_Caja"

            _sql.SetValue("AxC_Caja_Codigo", New TValue(_Cols.AxC_Caja_Codigo))
            _sql.SetValue("AxC_Caja_Terminal", New TValue(_Cols.AxC_Caja_Terminal))
            _sql.SetValue("AxC_Fec_Actualizacion", New TValue(Now))

            ' All five Where calls are added together. Leaving out Tarjeta_Operacion_Id would
            ' rewrite every operation row of a kind 1 authorizer on this register.
            _sql.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("Autorizador_Id"), New TValue(_Cols.Autorizador_Id))
            _sql.Where(New TField("Suc_Id"), New TValue(_Cols.Suc_id))
            _sql.Where(New TField("Caja_Id"), New TValue(_Cols.Caja_id))
            _sql.Where(New TField("Tarjeta_Operacion_Id"), New TValue(_Cols.Operacion_Id))

            If _sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Modify")
                _MsgError = _sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes by four key parts without Tarjeta_Operacion_Id. For a kind 1 authorizer this removes
    ''' the rows for every operation on the register. For example, rows for operations 1 and 2 on
    ''' register 5 are both deleted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Bitacora.Concepto = Me.GetType.Name

            Dim _sql As New TDelete(_Transaccion.Conexion)

            _sql.Table = "Autorizador_X_Caja"

            _sql.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("Autorizador_Id"), New TValue(_Cols.Autorizador_Id))
            _sql.Where(New TField("Suc_Id"), New TValue(_Cols.Suc_id))
            _sql.Where(New TField("Caja_Id"), New TValue(_Cols.Caja_id))

            If _sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Remove")
                _MsgError = _sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up by the same four parts as Remove. If several operation rows match, Record_Load
    ''' copies only the first row the query returns into Col. Unlike the list methods, zero rows
    ''' here returns False and clears Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _Sql As New TQuery(_Transaccion.Conexion)

            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Autorizador_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Caja_Id"))
            _Sql.Selected(New TField("A", "AxC_Caja_Codigo"))
            _Sql.Selected(New TField("A", "AxC_Caja_Terminal"))
            _Sql.Selected(New TField("A", "Tarjeta_Operacion_Id"))

            _Sql.From(New TFrom("Autorizador_X_Caja", "A", True))
            _Sql.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Autorizador_Id"), New TValue(_Cols.Autorizador_Id))
            _Sql.Where(New TField("Suc_id"), New TValue(_Cols.Suc_id))
            _Sql.Where(New TField("Caja_id"), New TValue(_Cols.Caja_id))

            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False

                    ' Clear runs before the add so the result becomes _Data.Tables(0), the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    ' This message is for the caller only. It is not sent to Save_Msg, because an
                    ' empty result is not treated as an error.
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Lists the authorizers of Param.Empresa that have a row for register Param.Caja in branch
    ''' Param.Sucursal. Kind 0 authorizers give one row per register row, and kind 1 authorizers
    ''' give one row per operation that has a register row. The two queries are combined with a
    ''' union and numbered again in an outer query.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Used only by the kind 1 query. It attaches every operation of the authorizer, and
            ' _Join3 then keeps only those with a register row.
            Dim _Join As New TJoin(TTipoJoin.Left, "Autorizador_Tarjeta_Operacion", "ATO", True)

            With _Join
                .Where(New TField("AT", "Emp_Id"), New TField("ATO", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("ATO", "Autorizador_Id"))
            End With

            ' Inner join, so a kind 0 authorizer without a row for this branch and register is
            ' left out of the list.
            Dim _Join2 As New TJoin(TTipoJoin.Inner, "Autorizador_X_Caja", "AC", True)

            With _Join2
                .Where(New TField("AT", "Emp_Id"), New TField("AC", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AC", "Autorizador_Id"))
                .Where(New TField("AC", "Suc_Id"), New TValue(Param.Sucursal))
                .Where(New TField("AC", "Caja_Id"), New TValue(Param.Caja))
            End With

            ' Reuses the alias AC under a different join. The last condition pairs each operation
            ' row with the register row stored for that operation, so an operation without one
            ' drops out.
            Dim _Join3 As New TJoin(TTipoJoin.Inner, "Autorizador_X_Caja", "AC", True)

            With _Join3
                .Where(New TField("ATO", "Emp_Id"), New TField("AC", "Emp_Id"))
                .Where(New TField("ATO", "Autorizador_Id"), New TField("AC", "Autorizador_Id"))
                .Where(New TField("AC", "Suc_Id"), New TValue(Param.Sucursal))
                .Where(New TField("AC", "Caja_Id"), New TValue(Param.Caja))
                .Where(New TField("ATO", "Tarjeta_Operacion_Id"), New TField("AC", "Tarjeta_Operacion_Id"))
            End With

            Dim _Query_Consulta1 As New TQuery(_Transaccion.Conexion)

            With _Query_Consulta1

                .Selected(New TField("AT", "Emp_Id", "Emp_Id"))
                .Selected(New TField("AT", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("AT", "Autorizador_Nombre", "Autorizador_Nombre"))
                .Selected(New TField("AT", "Autorizador_Terminal_Operacion", "Autorizador_Terminal_Operacion"))
                .Selected(New TField("AT", "Autorizador_Activo", "Autorizador_Activo"))
                ' The constant 0 and empty string fill the operation columns so both union
                ' branches return the same columns in the same order, which a SQL union needs.
                ' Kind 0 rows therefore always show Operacion_Id 0.
                .Selected(New TValue(0, "Operacion_Id"))
                .Selected(New TValue("", "Operacion_Nombre"))
                .Selected(New TIsNull(New TField("AC", "Suc_Id"), New TValue(0), "Suc_Id"))
                .Selected(New TIsNull(New TField("AC", "Caja_Id"), New TValue(0), "Id"))
                .Selected(New TIsNull(New TField("AC", "AxC_Caja_Terminal"), New TValue(""), "Caja_Terminal"))
                ' Numbers rows only inside this branch. The outer query numbers them again across
                ' the whole union.
                .Selected(New TField("", "Row_Number() Over (Order By AT.Emp_Id)", "Consecutivo"))

                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(_Join2)

                .Where(New TField("AT", "Emp_Id"), New TValue(Param.Empresa))
                ' Together with the filter value 1 in the second query, this splits authorizers by
                ' kind so neither branch repeats the other's rows.
                .Where(New TField("AT", "Autorizador_Terminal_Operacion"), New TValue(0))

            End With

            Dim Query_Consulta2 As New TQuery(_Transaccion.Conexion)

            With Query_Consulta2

                .Selected(New TField("AT", "Emp_Id", "Emp_Id"))
                .Selected(New TField("AT", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("AT", "Autorizador_Nombre", "Autorizador_Nombre"))
                .Selected(New TField("AT", "Autorizador_Terminal_Operacion", "Autorizador_Terminal_Operacion"))
                .Selected(New TField("AT", "Autorizador_Activo", "Autorizador_Activo"))
                ' The register row's operation id comes first, and the operation row's id is used
                ' when it is null.
                .Selected(New TIsNull(New TField("AC", "Tarjeta_Operacion_Id"), New TField("ATO", "Tarjeta_Operacion_Id"), "Operacion_Id"))
                .Selected(New TField("ATO", "Tarjeta_Operacion_Nombre", "Operacion_Nombre"))
                .Selected(New TIsNull(New TField("AC", "Suc_Id"), New TValue(0), "Suc_Id"))
                .Selected(New TIsNull(New TField("AC", "Caja_Id"), New TValue(0), "Id"))
                .Selected(New TIsNull(New TField("AC", "AxC_Caja_Terminal"), New TValue(""), "Caja_Terminal"))
                .Selected(New TField("", "Row_Number() Over (Order By AT.Emp_Id)", "Consecutivo"))

                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(_Join)
                .From(_Join3)

                .Where(New TField("AT", "Emp_Id"), New TValue(Param.Empresa))
                .Where(New TField("AT", "Autorizador_Terminal_Operacion"), New TValue(1))
            End With

            Dim _Union As New TUnion(_Transaccion.Conexion)

            With _Union
                ' The flag for the union-all option is turned off for these two branches.
                .Aplicar_Union_All = False
                .AddSql(_Query_Consulta1)
                .AddSql(Query_Consulta2)
            End With

            Dim _Query As New TQuery(_Transaccion.Conexion)

            With _Query

                .Selected(New TField("T", "Emp_Id"))
                .Selected(New TField("T", "Autorizador_Id"))
                .Selected(New TField("T", "Autorizador_Nombre"))
                .Selected(New TField("T", "Autorizador_Terminal_Operacion"))
                .Selected(New TField("T", "Operacion_Id"))
                .Selected(New TField("T", "Operacion_Nombre"))
                .Selected(New TField("T", "Suc_Id"))
                .Selected(New TField("T", "Id"))
                .Selected(New TField("T", "Caja_Terminal"))
                .Selected(New TField("T", "Autorizador_Activo"))
                ' The outer query does not read the branches' Consecutivo values. It numbers the
                ' union as a whole, so a first branch with 3 rows and a second with 2 gives 1
                ' through 5 ordered by Emp_Id. Rows with the same Emp_Id have no fixed order among
                ' themselves.
                .Selected(New TField("", "Row_Number() Over (Order By T.Emp_Id)", "Consecutivo"))

                .From(New TFrom(_Union, "T"))
            End With

            ' An empty list still returns True, with _Eof set to True. Callers have to check _Eof,
            ' not the return value, to tell an empty result from a failure.
            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = String.Empty
                _Cols.Initialize()
                Return True
            Else
                ' Throwing sends the query error to the Catch, so it is logged and stored the same
                ' way as an exception.
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the authorizer code, branch code, register code and terminal for one authorizer, card,
    ''' operation, branch and register. All five tables are joined by Where conditions, so any
    ''' missing link removes the row.
    ''' </summary>
    Public Function Datos_Terminal(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, _
                               ByVal pAutorizador_id As Integer, ByVal pTarjeta_id As Integer, _
                               ByVal pOperacion_id As Integer) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Autorizador_id"))
            _Query.Selected(New TField("A", "Autorizador_Codigo"))
            _Query.Selected(New TField("D", "AxS_Sucursal_Codigo", "Suc_Codigo"))
            _Query.Selected(New TField("E", "AxC_Caja_Codigo", "Caja_Codigo"))
            _Query.Selected(New TField("E", "AxC_Caja_Terminal", "Caja_Terminal"))
            _Query.From(New TFrom("Autorizador_Tarjeta", "A", True))
            ' Through the filter on Tarjeta_id below, this table limits the result to authorizers
            ' that accept the card pTarjeta_id.
            _Query.From(New TFrom("Autorizador_X_Tarjeta", "B", True))
            ' The filter on pOperacion_id below applies to both kinds of authorizer. A kind 0
            ' authorizer still needs a row for that operation here, or no row is returned.
            _Query.From(New TFrom("Autorizador_Tarjeta_Operacion", "C", True))
            _Query.From(New TFrom("Autorizador_X_Sucursal", "D", True))
            _Query.From(New TFrom("Autorizador_X_Caja", "E", True))
            _Query.Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
            _Query.Where(New TField("A", "Autorizador_Id"), New TField("B", "Autorizador_Id"))
            _Query.Where(New TField("A", "Emp_Id"), New TField("C", "Emp_Id"))
            _Query.Where(New TField("A", "Autorizador_Id"), New TField("C", "Autorizador_Id"))
            _Query.Where(New TField("A", "Emp_Id"), New TField("D", "Emp_Id"))
            _Query.Where(New TField("A", "Autorizador_Id"), New TField("D", "Autorizador_Id"))
            _Query.Where(New TField("D", "Emp_Id"), New TField("E", "Emp_Id"))
            _Query.Where(New TField("D", "Autorizador_Id"), New TField("E", "Autorizador_Id"))
            ' The register row is matched to the authorizer's branch row through the Emp_Id,
            ' Autorizador_Id and Suc_Id pairs. This gives the branch code and the register code
            ' and terminal from one branch.
            _Query.Where(New TField("D", "Suc_id"), New TField("E", "Suc_Id"))
            ' A kind 1 authorizer keeps one terminal per card operation, so its register row must be
            ' the requested operation's; a kind 0 authorizer keeps one terminal per register.
            _Query.WhereOR(True, New TWhere(New TField("A", "Autorizador_Terminal_Operacion"), OperadoresFiltros.Igual, New TValue(0)),
                           New TWhere(New TField("C", "Tarjeta_Operacion_Id"), OperadoresFiltros.Igual, New TField("E", "Tarjeta_Operacion_Id")))

            _Query.Where(New TField("E", "Emp_Id"), New TValue(pEmp_id))
            _Query.Where(New TField("E", "Suc_id"), New TValue(pSuc_id))
            ' These filters pick the register, and the Autorizador_Id filter below picks the
            ' authorizer. Rows from other registers of the same branch are excluded.
            _Query.Where(New TField("E", "Caja_id"), New TValue(pCaja_id))

            _Query.Where(New TField("A", "Autorizador_Id"), New TValue(pAutorizador_id))
            _Query.Where(New TField("B", "Tarjeta_id"), New TValue(pTarjeta_id))
            _Query.Where(New TField("C", "Tarjeta_Operacion_id"), New TValue(pOperacion_id))

            ' Several rows can come back when a join finds more than one match, for example a kind
            ' 0 authorizer with register rows for more than one operation. Only the result table
            ' is kept, and Col is not filled from it.
            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Datos_Terminal")
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the same columns as Datos_Terminal, but every join is a left join from
    ''' Autorizador_Tarjeta. A row comes back whenever the authorizer exists in the company, and a
    ''' null Suc_Codigo, Caja_Codigo or Caja_Terminal shows which link is absent.
    ''' </summary>
    Public Function Datos_Terminal_Verificacion(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, _
                               ByVal pAutorizador_Id As Integer, ByVal pTarjeta_Id As Integer, _
                               ByVal pOperacion_Id As Integer) As Boolean
        Try
            ' The card filter is inside the join, not in Where, so a missing card link gives nulls
            ' and does not remove the row. None of this join's columns are selected.
            Dim _J1 As New TJoin(TTipoJoin.Left, "Autorizador_X_Tarjeta", "AxT", True)

            With _J1
                .Where(New TField("AT", "Emp_Id"), New TField("AxT", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxT", "Autorizador_Id"))
                .Where(New TField("AxT", "Tarjeta_Id"), New TValue(pTarjeta_Id))
            End With

            Dim _J2 As New TJoin(TTipoJoin.Left, "Autorizador_Tarjeta_Operacion", "ATO", True)

            With _J2
                .Where(New TField("AT", "Emp_Id"), New TField("ATO", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("ATO", "Autorizador_Id"))
                ' The operation filter is in the join. When this operation is missing, ATO stays
                ' null, and _J4 then finds no register row either.
                .Where(New TField("ATO", "Tarjeta_Operacion_Id"), New TValue(pOperacion_Id))
            End With

            Dim _J3 As New TJoin(TTipoJoin.Left, "Autorizador_X_Sucursal", "AxS", True)

            With _J3
                .Where(New TField("AT", "Emp_Id"), New TField("AxS", "Emp_Id"))
                .Where(New TField("AxS", "Suc_Id"), New TValue(pSuc_Id))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxS", "Autorizador_Id"))
                ' Branch rows whose code is the string "0" are not joined, so they come back the
                ' same as a missing branch row, with Suc_Codigo null.
                .Where(New TField("AxS", "AxS_Sucursal_Codigo"), OperadoresFiltros.Diferente, New TValue("0"))
            End With

            Dim _J4 As New TJoin(TTipoJoin.Left, "Autorizador_X_Caja", "AxC", True)

            With _J4
                ' The register is joined through the branch row, not the authorizer row. If _J3
                ' found nothing, the register columns are null too.
                .Where(New TField("AxS", "Emp_Id"), New TField("AxC", "Emp_Id"))
                .Where(New TField("AxS", "Autorizador_Id"), New TField("AxC", "Autorizador_Id"))
                .Where(New TField("AxS", "Suc_Id"), New TField("AxC", "Suc_Id"))
                .Where(New TField("AxC", "Caja_Id"), New TValue(pCaja_Id))
                ' Unlike Datos_Terminal, the register row must match the requested operation for
                ' both kinds of authorizer.
                .Where(New TField("ATO", "Tarjeta_Operacion_Id"), New TField("AxC", "Tarjeta_Operacion_Id"))
            End With

            Dim _Query As New TQuery(_Transaccion.Conexion)

            With _Query
                .Selected(New TField("AT", "Autorizador_Id"))
                .Selected(New TField("AT", "Autorizador_Codigo"))
                .Selected(New TField("AxS", "AxS_Sucursal_Codigo", "Suc_Codigo"))
                .Selected(New TField("AxC", "AxC_Caja_Codigo", "Caja_Codigo"))
                .Selected(New TField("AxC", "AxC_Caja_Terminal", "Caja_Terminal"))
                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(_J1)
                .From(_J2)
                .From(_J3)
                .From(_J4)
                ' Only the company and authorizer filter rows in Where. If the authorizer does not
                ' exist, the result is empty and _Eof is True, but the method still returns True.
                .Where(New TField("AT", "Emp_Id"), New TValue(pEmp_Id))
                .Where(New TField("AT", "Autorizador_Id"), New TValue(pAutorizador_Id))
            End With

            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = String.Empty
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(_Query.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets the register code and terminal of one authorizer for a branch and register, without
    ''' checking a card or operation. Kind 1 authorizers can return one row for each operation
    ''' stored on the register.
    ''' </summary>
    Public Function Terminal_x_Autorizador(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pAutorizador_id As Integer) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Autorizador_id"))
            _Query.Selected(New TField("A", "Autorizador_Codigo"))
            _Query.Selected(New TField("B", "AxS_Sucursal_Codigo", "Suc_Codigo"))
            _Query.Selected(New TField("C", "AxC_Caja_Codigo", "Caja_Codigo"))
            _Query.Selected(New TField("C", "AxC_Caja_Terminal", "Caja_Terminal"))
            _Query.From(New TFrom("Autorizador_Tarjeta", "A", True))
            _Query.From(New TFrom("Autorizador_X_Sucursal", "B", True))
            _Query.From(New TFrom("Autorizador_X_Caja", "C", True))
            _Query.Where(New TField("A", "Emp_Id"), New TField("B", "Emp_Id"))
            _Query.Where(New TField("A", "Autorizador_Id"), New TField("B", "Autorizador_Id"))
            _Query.Where(New TField("B", "Emp_Id"), New TField("C", "Emp_Id"))
            _Query.Where(New TField("B", "Autorizador_Id"), New TField("C", "Autorizador_Id"))
            ' The Suc_Id pair makes the branch code come from the same branch as the register row.
            _Query.Where(New TField("B", "Suc_Id"), New TField("C", "Suc_Id"))

            _Query.Where(New TField("C", "Emp_Id"), New TValue(pEmp_id))
            _Query.Where(New TField("C", "Autorizador_Id"), New TValue(pAutorizador_id))
            _Query.Where(New TField("C", "Suc_id"), New TValue(pSuc_id))
            _Query.Where(New TField("C", "Caja_id"), New TValue(pCaja_id))

            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "Terminal_x_Autorizador")
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kind 0 version of the branch and register listing, limited to Param.Autorizador. It keeps
    ''' the operation placeholder columns so its layout matches List's first branch, with the branch
    ''' code added as Afiliacion.
    ''' </summary>
    Public Function Autorizador_Terminal_Caja_List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Join As New TJoin(TTipoJoin.Inner, "Autorizador_x_Sucursal", "AxS", True)

            With _Join
                .Where(New TField("AT", "Emp_Id"), New TField("AxS", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxS", "Autorizador_Id"))
                ' Both joins are inner joins. The authorizer needs a row for the branch and a row
                ' for the register, or the list is empty.
                .Where(New TField("AxS", "Suc_Id"), New TValue(Param.Sucursal))
            End With

            Dim _Join2 As New TJoin(TTipoJoin.Inner, "Autorizador_X_Caja", "AxC", True)

            With _Join2
                .Where(New TField("AT", "Emp_Id"), New TField("AxC", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxC", "Autorizador_Id"))
                .Where(New TField("AxC", "Suc_Id"), New TValue(Param.Sucursal))
                .Where(New TField("AxC", "Caja_Id"), New TValue(Param.Caja))
            End With

            Dim _Query As New TQuery(_Transaccion.Conexion)

            With _Query

                .Selected(New TField("AT", "Emp_Id", "Emp_Id"))
                .Selected(New TField("AT", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("AT", "Autorizador_Nombre", "Autorizador_Nombre"))
                .Selected(New TValue(0, "Operacion_Id"))
                .Selected(New TValue("", "Operacion_Nombre"))
                .Selected(New TIsNull(New TField("AxS", "Suc_Id"), New TValue(0), "Suc_Id"))
                ' The branch code goes out under the name Afiliacion, and a null code becomes an
                ' empty string.
                .Selected(New TIsNull(New TField("AxS", "AxS_Sucursal_Codigo"), New TValue(""), "Afiliacion"))
                .Selected(New TIsNull(New TField("AxC", "Caja_Id"), New TValue(0), "Id"))
                .Selected(New TIsNull(New TField("AxC", "AxC_Caja_Terminal"), New TValue(""), "Caja_Terminal"))
                .Selected(New TField("", "Row_Number() Over (Order By AT.Emp_Id)", "Consecutivo"))

                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(_Join)
                .From(_Join2)
                .Where(New TField("AT", "Emp_Id"), New TValue(Param.Empresa))
                .Where(New TField("AT", "Autorizador_Id"), New TValue(Param.Autorizador))
                ' Restricts the list to kind 0 authorizers, so a kind 1 Param.Autorizador returns
                ' an empty list with True and _Eof set to True.
                .Where(New TField("AT", "Autorizador_Terminal_Operacion"), New TValue(0))
            End With

            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = String.Empty
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kind 1 version for one authorizer: one row for each of its operations that has a register
    ''' row on Param.Caja, with the operation name and the terminal stored for it.
    ''' </summary>
    Public Function Autorizador_Terminal_Operacion_List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Left join, but _Join3 compares ATO.Tarjeta_Operacion_Id with the register row inside
            ' an inner join. An operation without a register row is dropped, not listed with
            ' nulls.
            Dim _Join As New TJoin(TTipoJoin.Left, "Autorizador_Tarjeta_Operacion", "ATO", True)

            With _Join
                .Where(New TField("AT", "Emp_Id"), New TField("ATO", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("ATO", "Autorizador_Id"))
            End With

            Dim _Join2 As New TJoin(TTipoJoin.Inner, "Autorizador_x_Sucursal", "AxS", True)

            With _Join2
                .Where(New TField("AT", "Emp_Id"), New TField("AxS", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxS", "Autorizador_Id"))
                .Where(New TField("AxS", "Suc_Id"), New TValue(Param.Sucursal))
            End With


            Dim _Join3 As New TJoin(TTipoJoin.Inner, "Autorizador_X_Caja", "AxC", True)

            With _Join3
                .Where(New TField("AT", "Emp_Id"), New TField("AxC", "Emp_Id"))
                .Where(New TField("AT", "Autorizador_Id"), New TField("AxC", "Autorizador_Id"))
                .Where(New TField("AxC", "Suc_Id"), New TValue(Param.Sucursal))
                .Where(New TField("AxC", "Caja_Id"), New TValue(Param.Caja))
                ' With this pairing, an authorizer with operations 1 and 2, where only operation 1
                ' has a register row, returns one row.
                .Where(New TField("ATO", "Tarjeta_Operacion_Id"), New TField("AxC", "Tarjeta_Operacion_Id"))

            End With

            Dim _Query As New TQuery(_Transaccion.Conexion)

            With _Query

                .Selected(New TField("AT", "Emp_Id", "Emp_Id"))
                .Selected(New TField("AT", "Autorizador_Id", "Autorizador_Id"))
                .Selected(New TField("AT", "Autorizador_Nombre", "Autorizador_Nombre"))
                ' The register row's operation id comes first, and the operation row's id is used
                ' when it is null, as in List's second branch.
                .Selected(New TIsNull(New TField("AxC", "Tarjeta_Operacion_Id"), New TField("ATO", "Tarjeta_Operacion_Id"), "Operacion_Id"))
                .Selected(New TField("ATO", "Tarjeta_Operacion_Nombre", "Operacion_Nombre"))
                .Selected(New TIsNull(New TField("AxS", "Suc_Id"), New TValue(0), "Suc_Id"))
                .Selected(New TIsNull(New TField("AxS", "AxS_Sucursal_Codigo"), New TValue(""), "Afiliacion"))
                .Selected(New TIsNull(New TField("AxC", "Caja_Id"), New TValue(0), "Id"))
                .Selected(New TIsNull(New TField("AxC", "AxC_Caja_Terminal"), New TValue(""), "Caja_Terminal"))
                .Selected(New TField("", "Row_Number() Over (Order By AT.Emp_Id)", "Consecutivo"))
                .From(New TFrom("Autorizador_Tarjeta", "AT", True))
                .From(_Join)
                .From(_Join2)
                .From(_Join3)
                .Where(New TField("AT", "Emp_Id"), New TValue(Param.Empresa))
                .Where(New TField("AT", "Autorizador_Id"), New TValue(Param.Autorizador))
                ' Restricts the list to kind 1 authorizers, so the two methods never return the
                ' same authorizer.
                .Where(New TField("AT", "Autorizador_Terminal_Operacion"), New TValue(1))
            End With

            If _Query.Open Then
                _Eof = (_Query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = String.Empty
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the lookup opens and finds no row for the five-part key. A row found
    ''' returns False, and Insert then runs Modify; a failed lookup throws its error.
    ''' </summary>
    Private Function ValidarInsert() As Boolean
        Dim _query As New TQuery(_Transaccion.Conexion)
        With _query
            .Selected(New TField("A", "Emp_Id"))
            .From(New TFrom("Autorizador_X_Caja", "A", True))
            .Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            .Where(New TField("Autorizador_Id"), New TValue(_Cols.Autorizador_Id))
            .Where(New TField("Suc_id"), New TValue(_Cols.Suc_id))
            .Where(New TField("Caja_id"), New TValue(_Cols.Caja_id))
            .Where(New TField("Tarjeta_Operacion_Id"), New TValue(_Cols.Operacion_Id))
        End With
        If _query.Open Then
            If _query.RowCount = 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Throw New Exception(_query.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' Expects the column names returned by ListKey and reads only the first row of
    ''' _Data.Tables(0). Callers must make sure that table has at least one row, as ListKey does by
    ''' checking RowCount first.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            ' Emp_Id, Autorizador_Id and Caja_Id are assigned without a DBNull check, because
            ' ListKey filtered on all three, so they cannot be null here.
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.Suc_id = IIf(Not IsDBNull(.Item("Suc_Id")), .Item("Suc_Id"), "")
            _Cols.Caja_id = .Item("Caja_Id")
            ' IIf evaluates both branches before choosing. The null check only decides which value
            ' is assigned, so a null code or terminal becomes an empty string.
            _Cols.AxC_Caja_Codigo = IIf(Not IsDBNull(.Item("AxC_Caja_Codigo")), .Item("AxC_Caja_Codigo"), "")
            _Cols.AxC_Caja_Terminal = IIf(Not IsDBNull(.Item("AxC_Caja_Terminal")), .Item("AxC_Caja_Terminal"), "")
            _Cols.Operacion_Id = IIf(Not IsDBNull(.Item("Tarjeta_Operacion_Id")), .Item("Tarjeta_Operacion_Id"), "")
        End With
    End Sub
    ''' <summary>
    ''' Always returns 1. None of the methods in this class use it, because every key part comes
    ''' from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
