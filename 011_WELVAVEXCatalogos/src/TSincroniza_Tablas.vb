' Maps rows of the PV_Sincroniza_Tablas table (name, order, filters) to the register held in
' _Cols, and reads and writes the per-box sync dates kept in PV_Sincroniza_Tablas_Caja. Insert,
' Modify and Remove build statements from _Cols and use Tabla_Nombre as the key. The listing
' methods load their result into the inherited _Data DataSet, and GuardarSincronizaciones later
' writes the first table of _Data back. Because of that, List_Cajas_X_Tabla must fill _Data before
' GuardarSincronizaciones runs, since the save reads its column aliases. The data-access methods
' do not throw: they return False or Nothing and keep the error text in _MsgError after logging it
' through MENSAJES.Metodos.Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Linq
Imports WELVAVEX.Torverix

Public Class TSincroniza_Tablas
    Inherits TManagerTable
    ''' <summary>
    ''' Current record: Insert, Modify, Remove and ListKey read it as input, Record_Load fills it,
    ''' and List, List_Cajas_X_Tabla and a failed ListKey reset it with Initialize.
    ''' </summary>
    Dim _Cols As TRegSincroniza_Tablas
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' A fresh register is created here so Col can be used straight after construction, before
        ' any query has run.
        _Cols = New TRegSincroniza_Tablas
    End Sub

    ''' <summary>
    ''' Returns the same instance the methods use, so changes a caller makes to Col's fields are
    ''' what Insert, Modify and Remove write.
    ''' </summary>
    Public Property Col() As TRegSincroniza_Tablas
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSincroniza_Tablas)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The function starts as False, so it returns True only when Execute succeeds. On
            ' failure the builder's MSG_Error is logged under "Insert" and copied to _MsgError.
            Insert = False
            Dim Instruccion As New TInsert(Me._Transaccion.Conexion)
            Instruccion.Table = "PV_Sincroniza_Tablas"
            Instruccion.Into("Tabla_Nombre", New TValue(_Cols.Nombre))
            Instruccion.Into("Tabla_Orden", New TValue(_Cols.Orden))
            Instruccion.Into("Tabla_Filtros", New TValue(_Cols.Filtros))
            If Instruccion.Execute Then
                Insert = True
                Exit Function
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "Insert")
                Me._MsgError = Instruccion.MSG_Error
                Insert = False
                Exit Function
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes only order and filters for the row whose Tabla_Nombre equals _Cols.Nombre; the name
    ''' itself cannot be renamed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Modify = False
            Dim Instruccion As New TUpdate(Me._Transaccion.Conexion)
            Instruccion.Table = "PV_Sincroniza_Tablas"
            Instruccion.SetValue("Tabla_Orden", New TValue(_Cols.Orden))
            Instruccion.SetValue("Tabla_Filtros", New TValue(_Cols.Filtros))
            Instruccion.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
            If Instruccion.Execute Then
                Modify = True
                Exit Function
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "Modify")
                Me._MsgError = Instruccion.MSG_Error
                Modify = False
                Exit Function
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Tabla_Nombre alone; only _Cols.Nombre needs to be set before calling.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Remove = False
            Dim Instruccion As New TDelete(Me._Transaccion.Conexion)
            Instruccion.Table = "PV_Sincroniza_Tablas"
            Instruccion.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
            If Instruccion.Execute Then
                Remove = True
                Exit Function
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "Remove")
                Me._MsgError = Instruccion.MSG_Error
                Remove = False
                Exit Function
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by _Cols.Nombre and, if found, copies it into _Cols through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ListKey = False
            Dim Instruccion As New TQuery(Me._Transaccion.Conexion)
            Instruccion.Selected(New TField("A", "Tabla_Nombre"))
            Instruccion.Selected(New TField("A", "Tabla_Orden"))
            Instruccion.Selected(New TField("A", "Tabla_Filtros"))
            Instruccion.From(New TFrom("PV_Sincroniza_Tablas", "A", True))
            Instruccion.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
            If Instruccion.Open Then
                ' Record_Load reads Rows(0), so it is only reached when at least one row came
                ' back.
                If Instruccion.RowCount > 0 Then
                    Me._Eof = False
                    ' The result is added right after Clear, and Record_Load then reads it as
                    ' Tables(0).
                    Me.Clear()
                    Me._Data.Tables.Add(Instruccion.Data)
                    Record_Load()
                    Return True
                Else
                    ' A missing row returns False just like a query error. Callers can only tell
                    ' them apart by _Eof being True and _MsgError holding "No hay datos".
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "ListKey")
                Me._MsgError = Instruccion.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Listing for display with aliases Nombre and Orden; Tabla_Filtros is not selected, so
    ''' Record_Load cannot be used on this result.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            List = False
            Dim Instruccion As New TQuery(Me._Transaccion.Conexion)
            Instruccion.Selected(New TField("A", "Tabla_Nombre", "Nombre"))
            Instruccion.Selected(New TField("A", "Tabla_Orden", "Orden"))
            Instruccion.From(New TFrom("PV_Sincroniza_Tablas", "A", True))
            ' The row named Bit_Tabla_Borrar is always left out of this listing, whatever the
            ' filter.
            Instruccion.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Diferente, New TValue("Bit_Tabla_Borrar"))
            ' The name condition is added only when TipoFiltro is NombreFiltro; any other filter
            ' type lists every row except the excluded one.
            If Param.TipoFiltro = TParam.NombreFiltro Then
                Instruccion.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            Instruccion.OrdenBy("A", "Tabla_Orden", TipoOrden.Ascendente)
            If Instruccion.Open Then
                ' An empty result still returns True, with _Eof set so callers can tell nothing
                ' matched.
                Me._Eof = Instruccion.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Instruccion.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "List")
                Me._MsgError = Instruccion.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every box that holds a sync row for the table named in Param.Nombre. The aliases
    ''' Sucursal, Caja and Última_Sincronización are the column names GuardarSincronizaciones reads
    ''' back, so they must stay in step with it.
    ''' </summary>
    Public Function List_Cajas_X_Tabla(ByVal Param As ParamFilter) As Boolean
        Try
            List_Cajas_X_Tabla = False
            Dim Instruccion As New TQuery(Me._Transaccion.Conexion)
            Instruccion.Selected(New TField("A", "Emp_id"))
            Instruccion.Selected(New TField("A", "Suc_id", "Sucursal"))
            Instruccion.Selected(New TField("A", "Caja_Id", "Caja"))
            Instruccion.Selected(New TField("B", "Suc_Nombre", "Nombre"))
            Instruccion.Selected(New TField("A", "Tabla_Nombre"))
            Instruccion.Selected(New TField("A", "Tabla_Fec_Sincroniza", "Última_Sincronización"))
            ' Builds an ID column from Emp_id, Suc_id and Caja_id joined with "-"; Caja_id is
            ' passed as raw SQL text converted to VARCHAR.
            Instruccion.Selected(New TConcat(New TConcat("A", "Emp_id", "A", "Suc_id", "", "-"), New TField("Convert(VARCHAR,A.Caja_id)"), "ID", "-"))
            Instruccion.From(New TFrom("PV_Sincroniza_Tablas_Caja", "A", True))
            ' The two From entries plus the Emp_id and Suc_id equalities below join each sync row
            ' to its branch to get Suc_Nombre.
            Instruccion.From(New TFrom("Sucursal", "B", True))
            Instruccion.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            Instruccion.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Instruccion.Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))

            If Instruccion.Open Then
                Me._Eof = Instruccion.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(Instruccion.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "List_Cajas_X_Tabla")
                Me._MsgError = Instruccion.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one entry per table for a single company, branch and box, sorted by name, each with
    ''' Nombre and Fecha_Sincronizar. It leaves _Data and _Cols untouched. No rows gives an empty
    ''' list, while an error gives Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista_Tablas_x_Caja_Ordenadas(pParam As ParamFilter) As List(Of TRegSincroniza_Tablas)
        Try
            Dim Instruccion As New TQuery(Me._Transaccion.Conexion)
            Dim Lst As New List(Of TRegSincroniza_Tablas)
            Instruccion.Selected(New TField("A", "Tabla_Nombre", "Nombre"))
            Instruccion.Selected(New TField("A", "Tabla_Fec_Sincroniza", "Fecha"))
            Instruccion.From(New TFrom("PV_Sincroniza_Tablas_Caja", "A", True))
            Instruccion.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Instruccion.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Instruccion.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            ' Excludes the Bit_Tabla_Borrar row here as well, matching List.
            Instruccion.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.Diferente, New TValue("Bit_Tabla_Borrar"))
            Instruccion.OrdenBy("A", "Tabla_Nombre", TipoOrden.Ascendente)
            If Instruccion.Open Then


                ' Rows are read by the aliases Nombre and Fecha set above; renaming a Selected
                ' alias without changing these keys breaks the conversion.
                Lst = (From A In Instruccion.Data.Rows
                       Select New TRegSincroniza_Tablas With {
                           .Nombre = A("Nombre"),
                           .Fecha_Sincronizar = A("Fecha")
                       }).ToList
            Else
                ' Throwing sends the builder error into the Catch, so it is logged the same way
                ' and Nothing is returned.
                Throw New Exception(Instruccion.MSG_Error)
            End If
            Return Lst
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets Tabla_Fec_Sincroniza to the fixed value "19000101" for one box's tables.
    ''' </summary>
    Public Function Actualizar_Tablas_X_Caja(pParam As ParamFilter) As Boolean
        Try
            Actualizar_Tablas_X_Caja = False
            Dim Instruccion As New TUpdate(Me._Transaccion.Conexion)
            Instruccion.Table = "PV_Sincroniza_Tablas_Caja"
            Instruccion.SetValue("Tabla_Fec_Sincroniza", New TValue("19000101"))
            Instruccion.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            Instruccion.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            Instruccion.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            ' "Todas" means every table of the box. Any other value is passed to TConjunto as the
            ' set of table names for an En condition.
            If pParam.Id_String <> "Todas" Then
                Instruccion.Where(New TField("Tabla_Nombre"), OperadoresFiltros.En, New TConjunto(pParam.Id_String))
            End If
            If Instruccion.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Instruccion.MSG_Error, "Modify")
                Me._MsgError = Instruccion.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Última_Sincronización of every row in _Data.Tables(0) back to
    ''' PV_Sincroniza_Tablas_Caja inside one transaction, so either all rows are updated or none.
    ''' Iniciada records whether the Catch must roll back.
    ''' </summary>
    Public Function GuardarSincronizaciones() As Boolean
        Dim Iniciada As Boolean = False
        Try
            Me._Transaccion.BeginTransaction()
            Iniciada = True
            ' An empty table still commits and returns True. If _Data has no table at all,
            ' Tables(0) throws and the Catch rolls back.
            If Me._Data.Tables(0).Rows.Count > 0 Then
                ' One update builder is reused. Clear after each successful row drops the previous
                ' Where conditions, which is why Table is reassigned at the top of every pass.
                Dim ODato As New TUpdate(Me._Transaccion.Conexion)
                Dim OFila As DataRow = Nothing
                For Each OFila In Me._Data.Tables(0).Rows
                    ODato.Table = "PV_Sincroniza_Tablas_Caja"
                    ODato.SetValue("Tabla_Fec_Sincroniza", New TValue(OFila.Item("Última_Sincronización")))
                    ODato.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(OFila.Item("Emp_id")))
                    ODato.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(OFila.Item("Sucursal")))
                    ODato.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(OFila.Item("Caja")))
                    ODato.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(OFila.Item("Tabla_Nombre")))
                    ' The first failing row stops the batch: Iniciada is cleared before RollBack
                    ' so the Catch will not roll back a second time if RollBack itself throws, and
                    ' the method returns False with nothing committed.
                    If ODato.Execute Then ODato.Clear() Else : MENSAJES.Metodos.Save_Msg(Me, ODato.MSG_Error, "GuardarSincronizaciones") : Me._MsgError = ODato.MSG_Error : Iniciada = False : Me._Transaccion.RollBack() : Return False
                Next
                Me._Transaccion.Commit()
                Return True
            Else
                Me._Transaccion.Commit()
                Return True
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            If Iniciada Then Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols using the unaliased column names selected
    ''' by ListKey, which only calls it after checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Nombre = .Item("Tabla_Nombre")
            Me._Cols.Orden = .Item("Tabla_Orden")
            Me._Cols.Filtros = .Item("Tabla_Filtros")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1; none of the methods shown in this class call it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
