' Maintains rows of Eco_Gasto_Envio, a shipping-cost record keyed by company, branch and Gasto_Id,
' through the TManagerTable contract. The caller fills Col and then calls Insert, Modify, Remove
' or ListKey, and each of them reads its values and key from that shared _Cols record. ListKey
' copies the query result into _Data and Record_Load maps its first row back into _Cols, so a
' record loaded that way can be edited and passed to Modify or Remove. The other functions link
' costs to locations in Eco_Gasto_Envio_X_Nivel and to branches in Eco_Sucursal, and build new
' TRegEcoGastoEnvio objects rather than filling _Cols. Failures come back as False or Nothing with
' the text left in _MsgError, and most paths also log it through MENSAJES.Metodos.Save_Msg.
Imports WELVAVEX.AccesoTablas
Public Class TEcoGastoEnvio
    Inherits TManagerTable

    ''' <summary>
    ''' Working record for this instance. Insert, Modify, Remove and ListKey take their key and
    ''' values from it, ListKey and Record_Load overwrite it, and Lista and
    ''' Validar_Ubicacion_Gasto_Por_Niveles take their company and branch filters from it.
    ''' </summary>
    Private _Cols As New TRegEcoGastoEnvio
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The setter replaces the whole record object, so every later call works on the object that
    ''' was assigned.
    ''' </summary>
    Public Property Col() As TRegEcoGastoEnvio
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoGastoEnvio)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts one row built from _Cols. Gasto_Fec_Actualizacion is always the current local time,
    ''' not a value from the record.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Sql As AccesoDatos.TInsert
        Try
            Sql = New AccesoDatos.TInsert(_Transaccion.Conexion)
            Sql.Table = "Eco_Gasto_Envio"
            Sql.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Into("Suc_Id", New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Into("Gasto_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            Sql.Into("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            Sql.Into("Gasto_Peso_Base_Maximo", New AccesoDatos.TValue(_Cols.Gasto_Peso_Base_Maximo))
            Sql.Into("Gasto_Monto_Base_Maximo", New AccesoDatos.TValue(_Cols.Gasto_Monto_Base_Maximo))
            Sql.Into("Gasto_Monto_Peso_Extra", New AccesoDatos.TValue(_Cols.Gasto_Monto_Peso_Extra))
            Sql.Into("Gasto_Retiro_En_Tienda", New AccesoDatos.TValue(_Cols.Gasto_Retiro_En_Tienda))
            Sql.Into("Gasto_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            If Sql.Execute Then
                ' Gasto_Id is not part of the insert. After a successful execute it is set to
                ' GetNext_Identity, which is the largest Gasto_Id in the whole table, and callers
                ' read it back from Col.
                _Cols.Gasto_Id = GetNext_Identity()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the row that matches the full key Emp_Id, Suc_Id and Gasto_Id. The three key columns
    ''' appear only in the WHERE clause, so this method cannot move a record to another company,
    ''' branch or id. A record whose Gasto_Id was never set or loaded matches no row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Sql As AccesoDatos.TUpdate
        Try
            Sql = New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Sql.Table = "Eco_Gasto_Envio"
            Sql.SetValue("Gasto_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            ' The update timestamp is refreshed on every Modify, whatever else has changed.
            Sql.SetValue("Gasto_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            Sql.SetValue("Usuario_Id", New AccesoDatos.TValue(_Cols.Usuario_Id))
            Sql.SetValue("Gasto_Peso_Base_Maximo", New AccesoDatos.TValue(_Cols.Gasto_Peso_Base_Maximo))
            Sql.SetValue("Gasto_Monto_Base_Maximo", New AccesoDatos.TValue(_Cols.Gasto_Monto_Base_Maximo))
            Sql.SetValue("Gasto_Monto_Peso_Extra", New AccesoDatos.TValue(_Cols.Gasto_Monto_Peso_Extra))
            Sql.SetValue("Gasto_Retiro_En_Tienda", New AccesoDatos.TValue(_Cols.Gasto_Retiro_En_Tienda))
            Sql.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Gasto_Id))
            If Sql.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New AccesoDatos.TDelete(_Transaccion.Conexion)
            ' The location assignments for this cost in Eco_Gasto_Envio_X_Nivel are removed first,
            ' on the same connection, and only then the cost row itself. If that first step
            ' reports failure, the cost row is kept and False is returned, without this method
            ' setting _MsgError.
            Dim pRemoveGastos = New TEcoGastoEnvioXNivel(_Transaccion.Conexion)
            If pRemoveGastos.RemoveByGastoEnvio(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Gasto_Id) Then
                Sql.Table = "Eco_Gasto_Envio"
                Sql.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                Sql.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                Sql.Where(New AccesoDatos.TField("Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Gasto_Id))
                If Sql.Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the single row that matches the full key currently held in _Cols, including the three
    ''' amount columns and the store-pickup flag.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Sql As AccesoDatos.TQuery
        Try
            Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' Emp_Id is selected so that Record_Load reads it back from the row.
            Sql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Nombre"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Peso_Base_Maximo"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Monto_Base_Maximo"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Monto_Peso_Extra"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Retiro_En_Tienda"))
            Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio", "A", True))
            Sql.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Gasto_Id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' _Eof tells callers whether a record is loaded. Record_Load always reads row
                    ' 0 of _Data.Tables(0), so the new result must be the first table in _Data
                    ' after Clear.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no match the record is reset with Initialize, so values from an earlier
                    ' load are not left in Col. The fixed text goes to _MsgError but is not
                    ' logged.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs no query and always reports success. Filtered lists come from ListFiltro, which returns
    ''' them directly.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns id, name, branch id and branch name for the costs of Param.Empresa, ordered by name
    ''' ascending. Extra filters come from Param.
    ''' </summary>
    Public Function ListFiltro(ByVal Param As ParamFilter) As List(Of TRegEcoGastoEnvio)
        Dim Sql As AccesoDatos.TQuery
        Dim Comp_Lista As List(Of TRegEcoGastoEnvio)
        Dim tmp As TRegEcoGastoEnvio
        Dim row As DataRow
        Dim tables As AccesoDatos.TJoin
        Try
            Comp_Lista = New List(Of TRegEcoGastoEnvio)
            tables = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Eco_Sucursal", "B", True)
            tables.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            tables.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))

            Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Id", "Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Nombre", "Nombre"))
            Sql.Selected(New AccesoDatos.TField("A", "Suc_Id", "Suc_Id"))
            Sql.Selected(New AccesoDatos.TField("B", "Suc_Nombre", "Suc_Nombre"))
            Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio", "A", True))
            Sql.From(tables)
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))

            ' A Sucursal of 0 means every branch. For example, Sucursal = 0 lists all branches of
            ' the company, while Sucursal = 4 lists only branch 4.
            If Param.Sucursal <> 0 Then
                Sql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Sucursal))
            End If

            ' Nombre does a like-match on the name and Codigo an equality on the id. Any other
            ' TipoFiltro adds no condition.
            If Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New AccesoDatos.TField("A", "Gasto_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                ' For Codigo, the id to match is carried in Param.Nombre.
                Sql.Where(New AccesoDatos.TField("A", "Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Nombre))
            End If

            ' This condition is on the joined branch table B and sits in the WHERE clause. Costs
            ' whose branch has no Eco_Sucursal row are therefore dropped as well, not only those
            ' in branches whose Suc_Ecommerce differs from 1.
            Sql.Where(New AccesoDatos.TField("B", "Suc_Ecommerce"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField(1))
            Sql.OrdenBy(New AccesoDatos.TField("A", "Gasto_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            If Sql.Open Then
                ' Both an empty result and a failed Open return Nothing, not an empty list, so
                ' callers must handle Nothing. The failed Open also leaves _MsgError untouched.
                If Sql.RowCount > 0 Then

                    For Each row In Sql.Data.Rows
                        tmp = New TRegEcoGastoEnvio()
                        tmp.Gasto_Id = row("Id")
                        tmp.Nombre = row("Nombre")
                        tmp.Suc_Id = row("Suc_Id")
                        tmp.Suc_Nombre = row("Suc_Nombre")
                        Comp_Lista.Add(tmp)
                    Next

                    Return Comp_Lista
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Has the same columns as ListFiltro, but the company and branch come from _Cols, with no
    ''' ecommerce condition and no ordering. Zero rows give an empty list, while a failed Open gives
    ''' Nothing.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoGastoEnvio)
        Dim Sql As AccesoDatos.TQuery
        Dim Comp_Lista As List(Of TRegEcoGastoEnvio)
        Dim tmp As TRegEcoGastoEnvio
        Dim row As DataRow
        Dim tables As AccesoDatos.TJoin
        Try
            Comp_Lista = New List(Of TRegEcoGastoEnvio)
            ' The left join keeps a cost whose branch has no Eco_Sucursal row. In that case
            ' Suc_Nombre comes back as a database null.
            tables = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Eco_Sucursal", "B", True)
            tables.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            tables.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))

            Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Id", "Id"))
            Sql.Selected(New AccesoDatos.TField("A", "Gasto_Nombre", "Nombre"))
            Sql.Selected(New AccesoDatos.TField("A", "Suc_Id", "Suc_Id"))
            Sql.Selected(New AccesoDatos.TField("B", "Suc_Nombre", "Suc_Nombre"))
            Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio", "A", True))
            Sql.From(tables)
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))

            ' As in ListFiltro, a branch id of 0 means every branch of the company.
            If _Cols.Suc_Id <> 0 Then
                Sql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            End If

            If Sql.Open Then
                For Each row In Sql.Data.Rows
                    tmp = New TRegEcoGastoEnvio()
                    tmp.Gasto_Id = row("Id")
                    tmp.Nombre = row("Nombre")
                    tmp.Suc_Id = row("Suc_Id")
                    tmp.Suc_Nombre = row("Suc_Nombre")
                    Comp_Lista.Add(tmp)
                Next
                Return Comp_Lista
            Else
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the cost assigned to one exact location (all three levels) of one company and branch.
    ''' The query starts from the assignment table and joins the cost row for its name.
    ''' </summary>
    Public Function Consultar_Gasto_Por_Niveles(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pNivelUno As Integer, ByVal pNivelDos As Integer, ByVal pNivelTres As Integer) As TRegEcoGastoEnvio
        Dim Sql As AccesoDatos.TQuery
        Dim Tabla As AccesoDatos.TJoin
        Dim Reg As TRegEcoGastoEnvio
        Try
            ' Reg stays Nothing when nothing matches and also when Open fails. Callers cannot tell
            ' these two cases apart, and _MsgError is not set for either.
            Reg = Nothing

            Tabla = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Eco_Gasto_Envio", "B", True)
            Tabla.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            Tabla.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))
            Tabla.Where(New AccesoDatos.TField("A", "Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Gasto_Id"))

            Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New AccesoDatos.TField("B", "Gasto_Id"))
            Sql.Selected(New AccesoDatos.TField("B", "Gasto_Nombre"))
            Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel", "A", True))
            Sql.From(Tabla)
            Sql.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_Id))
            Sql.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pSuc_Id))
            Sql.Where(New AccesoDatos.TField("A", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelUno))
            Sql.Where(New AccesoDatos.TField("A", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelDos))
            Sql.Where(New AccesoDatos.TField("A", "Nivel3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelTres))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Reg = New TRegEcoGastoEnvio
                    ' Only the first row is used. The query has no ORDER BY, so if one location is
                    ' assigned to several costs, the database decides which one comes back.
                    Reg.Gasto_Id = Sql.Data.Rows(0)("Gasto_Id")
                    Reg.Nombre = Sql.Data.Rows(0)("Gasto_Nombre")
                End If
            End If
            Return Reg

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Shipping costs assigned to any location under the given first two levels, one per Gasto_Id.
    ''' </summary>
    Public Function Consultar_Gastos_Por_Niveles(ByVal pEmp_Id As Integer, ByVal pNivelUno As Integer, ByVal pNivelDos As Integer) As List(Of TRegEcoGastoEnvio)
        ' The inner join drops assignments whose cost row no longer exists. There is no branch
        ' filter and no third-level filter, so every branch and every third-level location under
        ' the first two levels is matched.
        Dim Tabla As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Inner, "Eco_Gasto_Envio", "B", True)
        Tabla.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
        Tabla.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))
        Tabla.Where(New AccesoDatos.TField("A", "Gasto_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Gasto_Id"))
        Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)
        Sql.Selected(New AccesoDatos.TField("B", "Gasto_Id"))
        Sql.Selected(New AccesoDatos.TField("B", "Gasto_Nombre"))
        Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel", "A", True))
        Sql.From(Tabla)
        Sql.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pEmp_Id))
        Sql.Where(New AccesoDatos.TField("A", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelUno))
        Sql.Where(New AccesoDatos.TField("A", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelDos))
        ' A failed Open returns Nothing and copies the query error into _MsgError without logging
        ' it. There is no Try block, so exceptions from the query or from the grouping reach the
        ' caller.
        If Not Sql.Open Then
            _MsgError = Sql.MSG_Error
            Return Nothing
        End If
        ' Grouping collapses repeated costs. For example, rows for Gasto_Id 5, 5 and 8 give two
        ' records, 5 and 8. Nombre is taken from the first row of each group, and zero rows give
        ' an empty list.
        Return (From R As DataRow In Sql.Data.Rows Group By Id = R("Gasto_Id") Into G = Group
                Select New TRegEcoGastoEnvio With {.Gasto_Id = Id, .Nombre = G.First()("Gasto_Nombre")}).ToList
    End Function
    ''' <summary>
    ''' Returns True when the three-level location is assigned to some cost of the company and
    ''' branch in _Cols, and that branch has Suc_Activo equal to 1. Because the Suc_Activo test is
    ''' in the WHERE clause, a branch with no Eco_Sucursal row also fails.
    ''' </summary>
    Public Function Validar_Ubicacion_Gasto_Por_Niveles(ByVal pNivelUno As Integer, ByVal pNivelDos As Integer, ByVal pNivelTres As Integer) As Boolean
        Dim Sql As AccesoDatos.TQuery
        Dim Tabla As AccesoDatos.TJoin

        Try
            Tabla = New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Eco_Sucursal", "B", True)
            Tabla.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            Tabla.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))

            Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql.Selected(New AccesoDatos.TField("A", "Suc_id"))
            Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio_X_Nivel", "A", True))
            Sql.From(Tabla)
            Sql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Sql.Where(New AccesoDatos.TField("A", "Suc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            Sql.Where(New AccesoDatos.TField("A", "Nivel1_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelUno))
            Sql.Where(New AccesoDatos.TField("A", "Nivel2_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelDos))
            Sql.Where(New AccesoDatos.TField("A", "Nivel3_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNivelTres))
            Sql.Where(New AccesoDatos.TField("B", "Suc_Activo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
            If Sql.Open Then

                ' Zero rows leave a user-facing message in _MsgError. In the other branch RowCount
                ' is already above zero, so it returns True.
                If Sql.RowCount = 0 Then
                    _MsgError = "El sistema de entregas no está activo en la ubicación seleccionada."
                    Return False
                Else
                    Return Sql.RowCount > 0
                End If

            Else
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Needs at least one row in _Data.Tables(0), which ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        ' Initialize runs first, so fields that are not read here, such as Usuario_Id and
        ' Suc_Nombre, take whatever Initialize gives them rather than keeping values from an
        ' earlier record.
        _Cols.Initialize()

        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Suc_Id = Row("Suc_Id")
        _Cols.Gasto_Id = Row("Gasto_Id")
        _Cols.Gasto_Peso_Base_Maximo = Row("Gasto_Peso_Base_Maximo")
        _Cols.Gasto_Monto_Base_Maximo = Row("Gasto_Monto_Base_Maximo")
        _Cols.Gasto_Monto_Peso_Extra = Row("Gasto_Monto_Peso_Extra")
        _Cols.Gasto_Retiro_En_Tienda = Row("Gasto_Retiro_En_Tienda")
        ' Only Gasto_Nombre is checked for a database null, which becomes an empty string. The
        ' other columns are assigned as they come.
        _Cols.Nombre = IIf(Not IsDBNull(Row("Gasto_Nombre")), Row("Gasto_Nombre"), "")
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Returns the largest Gasto_Id in the whole table, with no company or branch filter. For
    ''' example, rows with ids 3 and 7 give 7. It returns 1 when the table is empty (MAX is NULL) and
    ''' throws with the query's error when the query fails to open.
    ''' </summary>
    Protected Overloads Overrides Function GetNext_Identity() As Long
        Dim Sql As AccesoDatos.TQuery

        Sql = New AccesoDatos.TQuery(_Transaccion.Conexion)
        Sql.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Gasto_Id"), "Maximo"))
        Sql.From(New AccesoDatos.TFrom("Eco_Gasto_Envio", "A", True))
        If Sql.Open Then
            ' MAX over an empty table still returns one row holding NULL, so Rows(0) exists
            ' whenever Open succeeds.
            If IsDBNull(Sql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Sql.Data.Rows(0)("Maximo")
            End If
        Else
            Throw New Exception(Sql.MSG_Error)
        End If
    End Function

End Class
