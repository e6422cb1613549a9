' Maintains the list of redeemable items (points and amount per item) for a frequent-customer
' program and the queries that find which items a customer can afford. Insert runs as one
' transaction: it deletes the program's existing redemption rows, reinserts one row per row of the
' in-memory table, then stamps a single update timestamp on the program header, its branch,
' article and redemption tables. List fills that in-memory table, and the insert loop reads List's
' column aliases, so List is the usual source of the rows to save. Every method reports success as
' a Boolean and leaves the reason in _MsgError.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TClienteFrecuenteCanje
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the key (Emp_Id, CF_Id) that Insert, Remove and the four update helpers use to scope
    ''' their statements; List resets it, so the key must be set again afterwards.
    ''' </summary>
    Private _Cols As New TRegClienteFrecuenteCanje

    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

    End Sub


    Public Property Col() As TRegClienteFrecuenteCanje
        Get
            Return _Cols
        End Get
        Set(value As TRegClienteFrecuenteCanje)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' One timestamp, wDtt, is shared by all five steps so every touched table gets the same
    ''' CF_Fec_Actualizacion value. Each helper returns False after setting _MsgError, and the Throw
    ''' carries that text to the Catch, which logs it, keeps it as the message and rolls back the
    ''' transaction. Nothing is committed unless all five steps succeed.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim wDtt As DateTime
        Dim wRta As Boolean
        Try
            wDtt = Now()
            _Transaccion.BeginTransaction()
            If Not Insertar_Canje(wDtt) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_Fecha_CF(wDtt) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_CF_Sucursales(wDtt) Then
                Throw New Exception(_MsgError)
            End If
            If Not Modificar_CF_Detalle(wDtt) Then
                Throw New Exception(_MsgError)
            End If
            ' Re-stamps the redemption rows that Insertar_Canje has just written with the same
            ' wDtt, so the values do not change.
            If Not Modificar_CF_Canje(wDtt) Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            wRta = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            wRta = False
        End Try
        Return wRta

    End Function

    ''' <summary>
    ''' Reports failure unconditionally. Edits are saved through Insert, which replaces the whole
    ''' set of items.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Return False

    End Function


    ''' <summary>
    ''' Deletes every redemption row of the program identified by _Cols.Emp_Id and _Cols.CF_Id, not
    ''' a single item. On failure it only sets _MsgError and does not log or roll back; callers
    ''' decide. Insert reaches it through Insertar_Canje.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Dim wDelete As TDelete
        Dim wRta As Boolean
        Try
            wDelete = New TDelete(_Transaccion.Conexion)
            wDelete.Table = "Cliente_Frecuente_Canje"

            wDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            wDelete.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Id))
            If wDelete.Execute() Then
                wRta = True
            Else
                _MsgError = wDelete.MSG_Error
                wRta = False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function


    ''' <summary>
    ''' Reports failure unconditionally.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Return False
    End Function

    ''' <summary>
    ''' Param.Empresa and Param.Id select the program. The second table is joined through the Where
    ''' clauses on company and article id, so an item whose article has no Articulo_Info row is not
    ''' listed.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim wQuery As TQuery
        Dim wRta As Boolean
        Try
            wQuery = New TQuery(_Transaccion.Conexion)
            ' The aliases Id, Nombre, Puntos, Monto and Disponible are the column names that
            ' Insertar_Canje reads back, so renaming them here breaks Insert.
            wQuery.Selected(New TField("A", "Articulo_Canje_Id", "Id"))
            wQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            wQuery.Selected(New TField("A", "Articulo_Canje_Puntos", "Puntos"))
            wQuery.Selected(New TField("A", "Articulo_Canje_Monto", "Monto"))
            wQuery.Selected(New TField("A", "Articulo_Canje_Disponible", "Disponible"))
            wQuery.From(New TFrom("Cliente_Frecuente_Canje", "A", True))
            wQuery.From(New TFrom("Articulo_Info", "B", True))
            wQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            wQuery.Where(New TField("A", "CF_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            wQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            wQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Canje_Id"))
            If wQuery.Open Then

                ' An empty result still counts as success. Only _Eof shows that no rows were
                ' found.
                _Eof = wQuery.RowCount <= 0

                Call Clear()

                _Data.Tables.Add(wQuery.Data)
                _MsgError = ""
                ' Clears the key columns after a load. Callers must set Col.Emp_Id and Col.CF_Id
                ' again before calling Insert or Remove.
                _Cols.Initialize()
                wRta = True
            Else
                _MsgError = wQuery.MSG_Error
                wRta = False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta

    End Function

    ''' <summary>
    ''' Lists items the customer can pay for in any program of the customer's company that is active
    ''' now, meaning the current time falls between CF_Fecha_Inicial and CF_Fecha_Final inclusive.
    ''' No program id or availability filter is applied here. Results are ordered cheapest first.
    ''' </summary>
    Public Function Determinar_Articulos(pCliente As TRegCliente) As Boolean
        Dim wQuery As TQuery
        Dim wRta As Boolean
        Try
            wQuery = New TQuery(_Transaccion.Conexion)
            wQuery.Selected(New TField("A", "Articulo_ID"))
            wQuery.Selected(New TField("A", "Articulo_Nombre"))
            wQuery.Selected(New TField("CFC", "Articulo_Canje_Puntos"))
            wQuery.Selected(New TField("CFC", "Articulo_Canje_Monto"))

            wQuery.From(New TFrom("Cliente_Frecuente", "CF", True))
            wQuery.From(New TFrom("Cliente_Frecuente_Canje", "CFC", True))
            wQuery.From(New TFrom("Articulo_Info", "A", True))
            wQuery.Where(New TField("CF", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Emp_Id))
            wQuery.Where(New TField("CF", "CF_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
            wQuery.Where(New TField("CF", "CF_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now()))
            wQuery.Where(New TField("CFC", "Emp_Id"), OperadoresFiltros.Igual, New TField("CF", "Emp_id"))
            wQuery.Where(New TField("CFC", "CF_Id"), OperadoresFiltros.Igual, New TField("CF", "CF_Id"))
            ' Spendable balance equals points earned minus points redeemed. For example, 500
            ' earned and 120 redeemed gives 380, so an item costing 380 is listed and one costing
            ' 400 is not.
            wQuery.Where(New TField("CFC", "Articulo_Canje_Puntos"), OperadoresFiltros.MenorOIgual, New TValue(pCliente.Punto_Gl_Ganado - pCliente.Punto_Gl_Canjeado))
            wQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CF", "Emp_id"))
            wQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("CFC", "Articulo_Canje_Id"))

            wQuery.OrdenBy("CFC", "Articulo_Canje_Puntos", TipoOrden.Ascendente)

            If wQuery.Open Then
                _Eof = wQuery.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(wQuery.Data)
                _MsgError = ""
                wRta = True
            Else
                Save_Msg(Me, wQuery.MSG_Error, "List")
                _MsgError = wQuery.MSG_Error
                wRta = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function

    ''' <summary>
    ''' Does the same job as Determinar_Articulos but takes its balance from card-level point
    ''' totals. It also limits the search to the card's own program, pCliente.CF_Id, and to items
    ''' whose Articulo_Canje_Disponible is 1.
    ''' </summary>
    Public Function Determina_Articulos(pCliente As TRegCFTarjeta) As Boolean
        Dim wQuery As TQuery
        Dim wRta As Boolean
        Try
            wQuery = New TQuery(_Transaccion.Conexion)
            wQuery.Selected(New TField("A", "Articulo_ID"))
            wQuery.Selected(New TField("A", "Articulo_Nombre"))
            wQuery.Selected(New TField("CFC", "Articulo_Canje_Puntos"))
            wQuery.Selected(New TField("CFC", "Articulo_Canje_Monto"))

            wQuery.From(New TFrom("Cliente_Frecuente", "CF", True))
            wQuery.From(New TFrom("Cliente_Frecuente_Canje", "CFC", True))
            wQuery.From(New TFrom("Articulo_Info", "A", True))
            wQuery.Where(New TField("CF", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pCliente.Emp_Id))
            wQuery.Where(New TField("CF", "Cf_Id"), OperadoresFiltros.Igual, New TValue(pCliente.CF_Id))
            wQuery.Where(New TField("CF", "CF_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
            wQuery.Where(New TField("CF", "CF_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Now()))
            wQuery.Where(New TField("CFC", "Emp_Id"), OperadoresFiltros.Igual, New TField("CF", "Emp_id"))
            wQuery.Where(New TField("CFC", "CF_Id"), OperadoresFiltros.Igual, New TField("CF", "CF_Id"))
            ' Card balance: Tarjeta_Punto_Gl_Ganado minus Tarjeta_Punto_Gl_Canjeado. A zero or
            ' negative result matches only items costing that many points or fewer.
            wQuery.Where(New TField("CFC", "Articulo_Canje_Puntos"), OperadoresFiltros.MenorOIgual, New TValue(pCliente.Tarjeta_Punto_Gl_Ganado - pCliente.Tarjeta_Punto_Gl_Canjeado))
            wQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("CF", "Emp_id"))
            wQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("CFC", "Articulo_Canje_Id"))
            wQuery.Where(New TField("CFC", "Articulo_Canje_Disponible"), OperadoresFiltros.Igual, New TValue(1))

            wQuery.OrdenBy("CFC", "Articulo_Canje_Puntos", TipoOrden.Ascendente)

            If wQuery.Open Then
                _Eof = wQuery.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(wQuery.Data)
                _MsgError = ""
                wRta = True
            Else
                Save_Msg(Me, wQuery.MSG_Error, "List")
                _MsgError = wQuery.MSG_Error
                wRta = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function

    ''' <summary>
    ''' Reads the first row only, and uses the physical column names rather than the aliases List
    ''' produces. It fails if no table or row is loaded.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.CF_Id = .Item("CF_Id")
            _Cols.Articulo_Canje_Id = .Item("Articulo_Canje_Id")
            _Cols.Canje_Puntos = .Item("Articulo_Canje_Puntos")
            _Cols.Canje_Monto = .Item("Articulo_Canje_Monto")
            _Cols.Canje_Disponible = .Item("Articulo_Canje_Disponible")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. This table's key comes from Emp_Id and CF_Id, which the caller supplies.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Deletes and then reinserts, so the saved items become exactly the rows in _Data.Tables(0).
    ''' With an empty table every item is removed and the method still returns True.
    ''' </summary>
    Private Function Insertar_Canje(pFecha_Act As DateTime) As Boolean
        Dim wInsert As TInsert
        Dim wRta As Boolean
        Try
            ' If the delete fails, Exit Function returns the default False, and _MsgError keeps
            ' the message Remove set.
            If Remove() Then
                wInsert = New TInsert(_Transaccion.Conexion)
                For Each wRow As DataRow In _Data.Tables(0).Rows
                    ' The company and program id come from _Cols for every row. The item values
                    ' come from the List-style columns Id, Puntos, Monto and Disponible.
                    wInsert.Table = "Cliente_Frecuente_Canje"
                    wInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    wInsert.Into("CF_Id", New TValue(_Cols.CF_Id))
                    wInsert.Into("Articulo_Canje_Id", New TValue(wRow("Id")))
                    wInsert.Into("Articulo_Canje_Puntos", New TValue(wRow("Puntos")))
                    wInsert.Into("Articulo_Canje_Monto", New TValue(wRow("Monto")))
                    ' Disponible is converted to Boolean before it is stored, so any value that
                    ' converts to True is saved as available.
                    wInsert.Into("Articulo_Canje_Disponible", New TValue(CType(wRow("Disponible"), Boolean)))
                    wInsert.Into("CF_Fec_Actualizacion", New TValue(pFecha_Act))
                    If wInsert.Execute Then
                        ' Clears the accumulated column and value pairs so the next row starts
                        ' from an empty insert. Without this, the next row's Into calls would add
                        ' to the previous ones.
                        Call wInsert.Clear()
                    Else
                        _MsgError = wInsert.MSG_Error
                        wRta = False
                        ' Stops at the first failed row. Rows inserted before it remain in the
                        ' open transaction until Insert rolls back.
                        Exit Function
                    End If
                Next
                wRta = True
            Else
                Exit Function
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try
        Return wRta
    End Function


    ''' <summary>
    ''' Stamps only the program header row that matches the company and program id. Matching zero
    ''' rows is not checked and depends on what TUpdate.Execute reports.
    ''' </summary>
    Private Function Modificar_Fecha_CF(pFecha_Act As DateTime) As Boolean
        Dim wUpdate As TUpdate
        Dim wRta As Boolean
        Try

            wUpdate = New TUpdate(_Transaccion.Conexion)
            wUpdate.Table = "Cliente_Frecuente"


            wUpdate.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            wUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            wUpdate.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Id))

            If wUpdate.Execute() Then
                wRta = True
            Else
                _MsgError = wUpdate.MSG_Error
                wRta = False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function

    ''' <summary>
    ''' Stamps every branch row of the program with the shared timestamp.
    ''' </summary>
    Private Function Modificar_CF_Sucursales(pFecha_Act As DateTime) As Boolean
        Dim wUpdate As TUpdate
        Dim wRta As Boolean
        Try

            wUpdate = New TUpdate(_Transaccion.Conexion)
            wUpdate.Table = "Cliente_Frecuente_Sucursal"


            wUpdate.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            wUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            wUpdate.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Id))

            If wUpdate.Execute() Then
                wRta = True
            Else
                _MsgError = wUpdate.MSG_Error
                wRta = False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function

    ''' <summary>
    ''' Stamps every article row of the program in Cliente_Frecuente_Articulos.
    ''' </summary>
    Private Function Modificar_CF_Detalle(pFecha_Act As DateTime) As Boolean
        Dim wUpdate As TUpdate
        Dim wRta As Boolean
        Try

            wUpdate = New TUpdate(_Transaccion.Conexion)
            wUpdate.Table = "Cliente_Frecuente_Articulos"


            wUpdate.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            wUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            wUpdate.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Id))

            If wUpdate.Execute() Then
                wRta = True
            Else
                _MsgError = wUpdate.MSG_Error
                wRta = False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function


    ''' <summary>
    ''' Stamps every redemption row of the program. It runs last in Insert, after the rows have been
    ''' reinserted.
    ''' </summary>
    Private Function Modificar_CF_Canje(pFecha_Act As DateTime) As Boolean
        Dim wUpdate As TUpdate
        Dim wRta As Boolean
        Try

            wUpdate = New TUpdate(_Transaccion.Conexion)
            wUpdate.Table = "Cliente_Frecuente_Canje"


            wUpdate.SetValue("CF_Fec_Actualizacion", New TValue(pFecha_Act))
            wUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            wUpdate.Where(New TField("CF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CF_Id))

            If wUpdate.Execute() Then
                wRta = True
            Else
                _MsgError = wUpdate.MSG_Error
                wRta = False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            wRta = False
        End Try

        Return wRta
    End Function


End Class
