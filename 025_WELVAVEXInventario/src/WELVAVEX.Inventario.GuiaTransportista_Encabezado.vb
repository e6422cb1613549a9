' Stores, changes, deletes and queries transport guides: a header row in
' Inv_Guia_Transportista_Encabezado, plus numbered detail rows in Inv_Guia_Transportista_Detalle
' that each point at a client guide in Inv_Guia_Cliente_Encabezado. Callers fill the record in
' _Cols with the key (Emp_Id, Suc_Id, Guia_Id) and other fields, then call Insert, Modify, Remove,
' ListKey or DesAplicar, all of which read that record; ListKey also fills it back, including its
' Detalle table through CargaDetalle. Write methods open a transaction on _Transaccion and end in
' Commit or RollBack, while GetNext_Identity and GuardaDetalle run inside the caller's
' transaction. Query methods leave their result as a table in _Data. Failures come back as False
' with _MsgError set, and the message is logged through MENSAJES.Metodos.Save_Msg. Some writes
' also change the Guia_Estado of the linked client guides: GuardaDetalle sets them to "TR" when
' the header state is "AP", and DesAplicar sets them back to "AP".
Imports System.Collections.Generic
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

' Nombre de la tabla: Inv_Guia_Transportista_Encabezado 
Public Class TGuiaTransportistaEncabezado
    Inherits TManagerTable

    ''' <summary>
    ''' The current guide record, shared by every method: the writes take their key and values from
    ''' it, and ListKey and Record_Load fill it from the database. Its Detalle table holds the
    ''' detail lines that GuardaDetalle persists.
    ''' </summary>
    Private _Cols As New TRegGuiaTransportistaEncabezado

    ''' <summary>
    ''' The connection goes to the base class; the methods in this class reach the database only
    ''' through _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record here replaces the one that every method reads its key and values
    ''' from, so the key must be set on the new record before any call.
    ''' </summary>
    Public Property Col() As TRegGuiaTransportistaEncabezado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegGuiaTransportistaEncabezado)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts the header and then its detail lines in one transaction, so a failure in either
    ''' leaves neither in the database. Emp_Id and Suc_Id must already be set because the new number
    ''' is counted per company and branch.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' The number is computed inside the transaction, just before the insert, and is
            ' written back into _Cols. After a successful Insert the caller reads the new guide
            ' number from Col.Guia_Id, and GuardaDetalle uses it for the detail rows.
            _Cols.Guia_Id = GetNext_Identity()

            Dim Cmd As New TInsert(_Transaccion.Conexion)
            Cmd.Table = "Inv_Guia_Transportista_Encabezado"
            Cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Cmd.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Cmd.Into("Guia_Id", New TValue(_Cols.Guia_Id))
            Cmd.Into("Camion_Id", New TValue(_Cols.Camion_Id))
            Cmd.Into("Chofer_Id", New TValue(_Cols.Chofer_Id))
            Cmd.Into("Guia_Fecha_Salida", New TValue(_Cols.Fecha_Salida))
            Cmd.Into("Guia_Fecha_Ingreso", New TValue(_Cols.Fecha_Ingreso))
            Cmd.Into("Guia_Observacion", New TValue(_Cols.Observacion))
            Cmd.Into("Guia_Estado", New TValue(_Cols.Estado))
            Cmd.Into("Guia_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            Cmd.Into("Guia_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            Cmd.Into("Guia_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))
            Cmd.Into("Guia_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            Cmd.Into("Guia_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            Cmd.Into("Guia_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            Cmd.Into("Guia_Fecha_Imprime", New TValue(_Cols.Fecha_Imprime))
            Cmd.Into("Guia_Usuario_Imprime", New TValue(_Cols.Usuario_Imprime))
            Cmd.Into("Guia_Fecha_DesAplica", New TValue(_Cols.Fecha_DesAplica))
            Cmd.Into("Guia_Usuario_DesAplica", New TValue(_Cols.Usuario_DesAplica))
            Cmd.Into("Guia_Fecha_Liquida", New TValue(_Cols.Fecha_Liquida))
            Cmd.Into("Guia_Usuario_Liquida", New TValue(_Cols.Usuario_Liquida))

            ' Each failed builder step is turned into an exception so that all failures reach the
            ' single catch block, which rolls back and logs.
            If Not Cmd.Execute Then
                Throw New Exception(Cmd.MSG_Error)
            End If

            ' The detail is saved only after the header row exists, because every detail row
            ' carries the same Emp_Id, Suc_Id and Guia_Id. GuardaDetalle reports failure through
            ' _MsgError, and that message is rethrown here so the catch rolls back the header as
            ' well.
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Any failure, whether from a builder, GetNext_Identity or GuardaDetalle, ends here:
            ' the whole transaction is rolled back, and the message is kept in _MsgError and
            ' logged under the name "Insert".
            _MsgError = ex.Message
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Insert")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates every non-key column of the header from _Cols, then replaces its whole detail, in
    ''' one transaction. The key fields are used only in the WHERE clause, so this method cannot
    ''' renumber a guide.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Cmd As New TUpdate(_Transaccion.Conexion)
            Cmd.Table = "Inv_Guia_Transportista_Encabezado"
            Cmd.SetValue("Camion_Id", New TValue(_Cols.Camion_Id))
            Cmd.SetValue("Chofer_Id", New TValue(_Cols.Chofer_Id))
            Cmd.SetValue("Guia_Fecha_Salida", New TValue(_Cols.Fecha_Salida))
            Cmd.SetValue("Guia_Fecha_Ingreso", New TValue(_Cols.Fecha_Ingreso))
            Cmd.SetValue("Guia_Observacion", New TValue(_Cols.Observacion))
            Cmd.SetValue("Guia_Estado", New TValue(_Cols.Estado))
            Cmd.SetValue("Guia_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            Cmd.SetValue("Guia_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            Cmd.SetValue("Guia_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))
            Cmd.SetValue("Guia_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            Cmd.SetValue("Guia_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            Cmd.SetValue("Guia_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            Cmd.SetValue("Guia_Fecha_Imprime", New TValue(_Cols.Fecha_Imprime))
            Cmd.SetValue("Guia_Usuario_Imprime", New TValue(_Cols.Usuario_Imprime))
            Cmd.SetValue("Guia_Fecha_DesAplica", New TValue(_Cols.Fecha_DesAplica))
            Cmd.SetValue("Guia_Usuario_DesAplica", New TValue(_Cols.Usuario_DesAplica))
            Cmd.SetValue("Guia_Fecha_Liquida", New TValue(_Cols.Fecha_Liquida))
            Cmd.SetValue("Guia_Usuario_Liquida", New TValue(_Cols.Usuario_Liquida))

            ' The three key columns identify the row to update. If no row matches, nothing is
            ' changed in the header, but GuardaDetalle still runs below.
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Cmd.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))

            If Not Cmd.Execute Then
                Throw New Exception(Cmd.MSG_Error)
            End If

            ' GuardaDetalle deletes all existing detail rows for this key and reinserts the rows
            ' of _Cols.Detalle, so lines removed from that table disappear from the database. If
            ' the header state is "AP", the referenced client guides are also set to "TR".
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Update")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the guide's detail rows first and then its header, the reverse of the order Insert
    ''' uses. Both deletes share one transaction, so either both happen or neither does.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Dlt As New TDelete(_Transaccion.Conexion)
            ' Clear resets the delete builder before its first use. It is called again below so
            ' the same object can be reused for the header table.
            Dlt.Clear()
            Dlt.Table = "Inv_Guia_Transportista_Detalle"
            Dlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Dlt.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Dlt.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not Dlt.Execute Then
                Throw New Exception(Dlt.MSG_Error)
            End If

            ' Without this reset, the header delete would be built on top of the table name and
            ' conditions of the detail delete.
            Dlt.Clear()
            Dlt.Table = "Inv_Guia_Transportista_Encabezado"
            Dlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Dlt.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Dlt.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not Dlt.Execute Then
                Throw New Exception(Dlt.MSG_Error)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Remove")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one guide by the key already placed in _Cols. On a hit, it loads the header into
    ''' _Cols and its detail lines into _Cols.Detalle. It returns False when the key is not found,
    ''' when the query fails, or when the detail cannot be loaded.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            Selec.Selected(New TField("A", "Guia_Id"))
            Selec.Selected(New TField("A", "Camion_Id"))
            Selec.Selected(New TField("A", "Chofer_Id"))
            Selec.Selected(New TField("A", "Guia_Fecha_Salida"))
            Selec.Selected(New TField("A", "Guia_Fecha_Ingreso"))
            Selec.Selected(New TField("A", "Guia_Observacion"))
            Selec.Selected(New TField("A", "Guia_Estado"))
            Selec.Selected(New TField("A", "Guia_Fecha_Crea"))
            Selec.Selected(New TField("A", "Guia_Usuario_Crea"))
            Selec.Selected(New TField("A", "Guia_Fecha_Modifica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Modifica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Aplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Imprime"))
            Selec.Selected(New TField("A", "Guia_Usuario_Imprime"))
            Selec.Selected(New TField("A", "Guia_Fecha_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Liquida"))
            Selec.Selected(New TField("A", "Guia_Usuario_Liquida"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Selec.Open Then
                If Selec.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads row 0 of table 0, so _Data is cleared and this result is
                    ' added first. That makes the header query the first table.
                    Clear()
                    _Data.Tables.Add(Selec.Data)
                    Record_Load()

                    ' The old detail is dropped before reloading, so a failed CargaDetalle does
                    ' not leave the detail of a previously loaded guide in _Cols. In that case
                    ' ListKey returns False even though the header row was found.
                    _Cols.Detalle = Nothing
                    If CargaDetalle() Then
                        Return True
                    Else
                        Throw New Exception("Problemas al cargar el detalle de la guía. " & _MsgError)
                    End If
                Else
                    ' Not found is reported through _Eof and the message "No hay datos". The
                    ' record is reset, so _Cols no longer holds the key that was searched for.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The query builder failed to open. The error is logged and kept, and no exception
                ' is thrown.
                MENSAJES.Metodos.Save_Msg(Me, Selec.MSG_Error, "ListKey")
                _MsgError = Selec.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same header query as ListKey, keyed on the values in _Cols, but only stores the
    ''' result table in _Data without copying it into _Cols. It returns True even when no row
    ''' matches; _Eof then reports the empty result.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            Selec.Selected(New TField("A", "Guia_Id"))
            Selec.Selected(New TField("A", "Camion_Id"))
            Selec.Selected(New TField("A", "Chofer_Id"))
            Selec.Selected(New TField("A", "Guia_Fecha_Salida"))
            Selec.Selected(New TField("A", "Guia_Fecha_Ingreso"))
            Selec.Selected(New TField("A", "Guia_Observacion"))
            Selec.Selected(New TField("A", "Guia_Estado"))
            Selec.Selected(New TField("A", "Guia_Fecha_Crea"))
            Selec.Selected(New TField("A", "Guia_Usuario_Crea"))
            Selec.Selected(New TField("A", "Guia_Fecha_Modifica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Modifica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Aplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Imprime"))
            Selec.Selected(New TField("A", "Guia_Usuario_Imprime"))
            Selec.Selected(New TField("A", "Guia_Fecha_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Liquida"))
            Selec.Selected(New TField("A", "Guia_Usuario_Liquida"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Selec.Open Then
                ' For example, with zero rows _Eof becomes True, while the method still returns
                ' True.
                _Eof = Selec.RowCount <= 0
                Clear()
                _Data.Tables.Add(Selec.Data)
                _MsgError = ""

                ' The record is reset after the query, so the key in _Cols is gone once List
                ' returns and the data is available only through _Data.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Selec.MSG_Error, "List")
                _MsgError = Selec.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists transport guide headers with the truck and driver names for one company and branch.
    ''' Optional filters are a creation-date range, a single guide number and one exact state. The
    ''' result replaces the tables in _Data.
    ''' </summary>
    Public Function Consultar(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            Selec.Selected(New TField("A", "Guia_Id"))
            Selec.Selected(New TField("A", "Camion_Id"))
            Selec.Selected(New TField("B", "Camion_Nombre"))
            Selec.Selected(New TField("A", "Chofer_Id"))
            Selec.Selected(New TField("C", "Chofer_Nombre"))
            Selec.Selected(New TField("A", "Guia_Fecha_Salida"))
            Selec.Selected(New TField("A", "Guia_Fecha_Ingreso"))
            Selec.Selected(New TField("A", "Guia_Observacion"))
            Selec.Selected(New TField("A", "Guia_Estado"))
            Selec.Selected(New TField("A", "Guia_Fecha_Crea"))
            Selec.Selected(New TField("A", "Guia_Usuario_Crea"))
            Selec.Selected(New TField("A", "Guia_Fecha_Modifica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Modifica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Aplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Imprime"))
            Selec.Selected(New TField("A", "Guia_Usuario_Imprime"))
            Selec.Selected(New TField("A", "Guia_Fecha_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Usuario_DesAplica"))
            Selec.Selected(New TField("A", "Guia_Fecha_Liquida"))
            Selec.Selected(New TField("A", "Guia_Usuario_Liquida"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
            Selec.From(New TFrom("Camion", "B", True))
            Selec.From(New TFrom("Chofer", "C", True))

            ' These field-to-field conditions pair each guide with its truck and its driver within
            ' the same company. A guide whose Camion or Chofer row is missing therefore does not
            ' appear in the result.
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Selec.Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TField("B", "Camion_Id"))
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Selec.Where(New TField("A", "Chofer_Id"), OperadoresFiltros.Igual, New TField("C", "Chofer_Id"))

            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            ' Both bounds are inclusive and are compared against Guia_Fecha_Crea, not against the
            ' departure or arrival dates.
            If Param.Filtrar_x_Fecha Then
                Selec.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                Selec.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
            End If

            ' A value of zero or less means no filter on the guide number.
            If Param.Guia > 0 Then
                Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(Param.Guia))
            End If

            ' Here the state is compared with = as a single value. ConsultarDocumentos instead
            ' accepts a comma list through ListaTexto.
            If Param.Estado.Trim <> "" Then
                Selec.Where(New TField("A", "Guia_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If

            If Selec.Open Then
                Clear()
                _Data.Tables.Add(Selec.Data)
                _MsgError = ""
            Else
                Throw New Exception(Selec.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consultar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the list of client guides that can be put on transport guide Param.Guia, shaped
    ''' exactly like the Detalle table that CargaDetalle produces (same column names, order and
    ''' table name). This lets the caller use the result as _Cols.Detalle. Client guides already
    ''' placed on a different transport guide are dropped from the list.
    ''' </summary>
    Public Function ConsultarDocumentos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            ' These computed columns fill the detail shape. Guia_Id is set to the guide being
            ' edited, while Detalle_Id and both bulk counts start at 0. Incluir is 0 here, whereas
            ' CargaDetalle returns 1 for lines already saved.
            Selec.Selected(New TField("", "CAST(" & Param.Guia & " AS INT)", "Guia_Id"))
            Selec.Selected(New TField("", "CAST(0 AS SMALLINT)", "Detalle_Id"))
            Selec.Selected(New TField("A", "Guia_Id", "Guia_Cliente"))
            Selec.Selected(New TField("A", "Cliente_Id"))
            Selec.Selected(New TField("A", "Cliente_Nombre"))
            Selec.Selected(New TField("B", "Ruta_Nombre", "Ruta"))
            Selec.Selected(New TField("A", "Guia_Estado", "Estado"))
            Selec.Selected(New TField("A", "Guia_Total_Cobro", "Total_Cobro"))
            Selec.Selected(New TField("A", "Guia_Total_NoCobro", "Total_NoCobro"))
            Selec.Selected(New TField("A", "Guia_Fecha_Crea", "Fecha_Crea"))
            Selec.Selected(New TField("", "CAST(0 AS DECIMAL(18, 4))", "Bulto_Fragil"))
            Selec.Selected(New TField("", "CAST(0 AS DECIMAL(18, 4))", "Bulto_General"))
            Selec.Selected(New TField("", "CAST(0 AS BIT)", "Incluir"))
            Selec.Selected(New TField("A", "Guia_Total_Peso_Cobro", "Total_Peso_Cobro"))
            Selec.Selected(New TField("A", "Guia_Total_Peso_NoCobro", "Total_Peso_NoCobro"))
            Selec.Selected(New TField("A", "Guia_Total_Volumen_Cobro", "Total_Volumen_Cobro"))
            Selec.Selected(New TField("A", "Guia_Total_Volumen_NoCobro", "Total_Volumen_NoCobro"))

            Selec.From(New TFrom("Inv_Guia_Cliente_Encabezado", "A", True))

            ' The route join makes each client guide need a matching INV_Ruta row through
            ' Cliente_Ruta in the same company. A client guide without one is left out, as it is
            ' in CargaDetalle.
            Selec.From(New TFrom("INV_Ruta", "B", True))
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Selec.Where(New TField("A", "Cliente_Ruta"), OperadoresFiltros.Igual, New TField("B", "Ruta_Id"))

            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            If Param.Filtrar_x_Fecha Then
                Selec.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                Selec.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
            End If

            ' GuiaCliente filters on a client guide number, unlike Param.Guia, which names the
            ' transport guide being edited.
            If Param.GuiaCliente > 0 Then
                Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(Param.GuiaCliente))
            End If

            If Param.Estado.Trim <> "" Then
                ' Param.Estado may hold several states separated by commas. For example, "AP, IM"
                ' becomes the set 'AP', 'IM' for an IN filter.
                Selec.Where(New TField("A", "Guia_Estado"), OperadoresFiltros.En, New TConjunto(ListaTexto(Param.Estado)))
            End If

            If Param.Cliente > 0 Then
                Selec.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            End If

            If Selec.Open Then
                ' Clone copies only the columns, so TempDt starts empty with the same schema, and
                ' the rows that pass the check below are imported into it.
                Dim TempDt As DataTable = Selec.Data.Clone

                For Each Fila As DataRow In Selec.Data.Rows
                    ' Runs one query per candidate to find any detail row on a different transport
                    ' guide that already uses this client guide. For example, if client guide 15
                    ' sits on transport guide 8, editing guide 9 drops it, while editing guide 8
                    ' keeps it because rows of the guide itself are excluded by the Diferente
                    ' condition.
                    Dim SelecB As New TQuery(_Transaccion.Conexion)
                    SelecB.Selected(New TField("", "TOP 1 A.Guia_Id", "Guia_Id"))
                    SelecB.From(New TFrom("Inv_Guia_Transportista_Detalle", "A", True))
                    SelecB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Emp_Id")))
                    SelecB.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila.Item("Suc_Id")))
                    SelecB.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Diferente, New TValue(Param.Guia))
                    SelecB.Where(New TField("A", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TValue(Fila.Item("Guia_Cliente")))
                    If SelecB.Open Then
                        ' No row means no other transport guide references the client guide, so it
                        ' stays in the list. If any check query fails, the whole method fails.
                        If SelecB.RowCount = 0 Then
                            TempDt.ImportRow(Fila)
                        End If
                    Else
                        Throw New Exception(SelecB.MSG_Error)
                    End If
                Next

                ' The raw query result is discarded so that _Data ends up with only the filtered
                ' table.
                _Data.Tables.Clear()

                ' The table name matches the one CargaDetalle gives _Cols.Detalle, so either table
                ' can stand in for the other.
                TempDt.TableName = "Detalle"

                _Data.Tables.Add(TempDt)
            Else
                Throw New Exception(Selec.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ConsultarDocumentos")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks every guide listed in Param.Guias as printed ("IM", with the database time and
    ''' Param.Usuario), then reads those guides back with their detail lines for printing, all in
    ''' one transaction.
    ''' </summary>
    Public Function Imprimir(ByVal Param As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Inv_Guia_Transportista_Encabezado"
            Upd.SetValue("Guia_Estado", New TValue("IM"))
            ' The date is passed as a field expression, not a value, so it is evaluated by the
            ' database when the UPDATE runs.
            Upd.SetValue("Guia_Fecha_Imprime", New TField("GETDATE()"))
            Upd.SetValue("Guia_Usuario_Imprime", New TValue(Param.Usuario))
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Param.Guias is a comma list of numbers. ListaNumeros reparses each entry as a Long,
            ' so an empty or non-numeric entry throws and the transaction is rolled back.
            Upd.Where(New TField("Guia_Id"), OperadoresFiltros.En, New TConjunto(ListaNumeros(Param.Guias)))
            If Not Upd.Execute Then
                Throw New Exception(Upd.MSG_Error)
            End If

            ' The read-back runs inside the same transaction, so it sees the state and print data
            ' just written.
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("E", "Emp_Id"))
            Selec.Selected(New TField("E", "Suc_Id"))
            Selec.Selected(New TField("E", "Guia_Id"))
            Selec.Selected(New TField("E", "Camion_Id"))
            Selec.Selected(New TField("A", "Camion_Nombre"))
            Selec.Selected(New TField("E", "Chofer_Id"))
            Selec.Selected(New TField("B", "Chofer_Nombre"))
            Selec.Selected(New TField("E", "Guia_Fecha_Salida", "Fecha_Salida"))
            Selec.Selected(New TField("E", "Guia_Fecha_Ingreso", "Fecha_Ingreso"))
            Selec.Selected(New TField("E", "Guia_Observacion", "Observacion"))
            Selec.Selected(New TField("E", "Guia_Estado", "Estado"))
            Selec.Selected(New TField("E", "Guia_Fecha_Crea", "Fecha_Crea"))
            Selec.Selected(New TField("E", "Guia_Usuario_Crea", "Usuario_Crea"))
            Selec.Selected(New TField("E", "Guia_Fecha_Modifica", "Fecha_Modifica"))
            Selec.Selected(New TField("E", "Guia_Usuario_Modifica", "Usuario_Modifica"))
            Selec.Selected(New TField("E", "Guia_Fecha_Aplica", "Fecha_Aplica"))
            Selec.Selected(New TField("E", "Guia_Usuario_Aplica", "Usuario_Aplica"))
            Selec.Selected(New TField("E", "Guia_Fecha_Imprime", "Fecha_Imprime"))
            Selec.Selected(New TField("E", "Guia_Usuario_Imprime", "Usuario_Imprime"))
            Selec.Selected(New TField("E", "Guia_Fecha_DesAplica", "Fecha_DesAplica"))
            Selec.Selected(New TField("E", "Guia_Usuario_DesAplica", "Usuario_DesAplica"))
            Selec.Selected(New TField("E", "Guia_Fecha_Liquida", "Fecha_Liquida"))
            Selec.Selected(New TField("E", "Guia_Usuario_Liquida", "Usuario_Liquida"))

            Selec.Selected(New TField("D", "Detalle_Id"))
            Selec.Selected(New TField("D", "Detalle_Guia_Cliente", "Guia_Cliente"))
            Selec.Selected(New TField("C", "Cliente_Id"))
            Selec.Selected(New TField("C", "Cliente_Nombre"))
            Selec.Selected(New TField("D", "Detalle_Bulto_General", "Bulto_General"))
            Selec.Selected(New TField("D", "Detalle_Bulto_Fragil", "Bulto_Fragil"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "E", True))
            Selec.From(New TFrom("Inv_Guia_Transportista_Detalle", "D", True))
            Selec.From(New TFrom("Camion", "A", True))
            Selec.From(New TFrom("Chofer", "B", True))
            Selec.From(New TFrom("Inv_Guia_Cliente_Encabezado", "C", True))

            ' All the joins are field equalities, so a guide appears only through its detail rows:
            ' one row per detail line, with truck, driver and client guide matched. A guide with
            ' no detail lines is updated above but returns no rows.
            Selec.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Selec.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            Selec.Where(New TField("E", "Guia_Id"), OperadoresFiltros.Igual, New TField("D", "Guia_Id"))
            Selec.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Selec.Where(New TField("E", "Camion_Id"), OperadoresFiltros.Igual, New TField("A", "Camion_Id"))
            Selec.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Selec.Where(New TField("E", "Chofer_Id"), OperadoresFiltros.Igual, New TField("B", "Chofer_Id"))
            Selec.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Selec.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            Selec.Where(New TField("D", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TField("C", "Guia_Id"))

            Selec.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Selec.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Selec.Where(New TField("E", "Guia_Id"), OperadoresFiltros.En, New TConjunto(ListaNumeros(Param.Guias)))

            ' The rows are ordered by guide and then by line number, so the detail of each guide
            ' comes out grouped and in Detalle_Id order.
            Selec.OrdenBy("E", "Emp_Id", TipoOrden.Ascendente)
            Selec.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            Selec.OrdenBy("E", "Guia_Id", TipoOrden.Ascendente)
            Selec.OrdenBy("D", "Detalle_Id", TipoOrden.Ascendente)

            If Selec.Open Then
                Clear()
                _Data.Tables.Add(Selec.Data)
                _MsgError = ""
            Else
                Throw New Exception(Selec.MSG_Error)
            End If

            ' The commit comes only after the read succeeds, so a failing query also undoes the
            ' state change.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Imprimir")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the state, date and user that the caller placed in _Cols onto the header, then sets
    ''' every client guide on this guide back to "AP", in one transaction.
    ''' </summary>
    Public Function DesAplicar() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Inv_Guia_Transportista_Encabezado"
            ' The new state is taken from _Cols as given; this method does not choose it.
            Upd.SetValue("Guia_Estado", New TValue(_Cols.Estado))
            Upd.SetValue("Guia_Fecha_DesAplica", New TValue(_Cols.Fecha_DesAplica))
            Upd.SetValue("Guia_Usuario_DesAplica", New TValue(_Cols.Usuario_DesAplica))
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Upd.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not Upd.Execute Then
                Throw New Exception(Upd.MSG_Error)
            End If

            Upd.Clear()
            ' The detail is reloaded from the database into _Cols.Detalle, replacing whatever the
            ' caller held. A guide with no detail lines makes CargaDetalle fail with "No hay
            ' datos.", which rolls back the header update too.
            If Not CargaDetalle() Then
                Throw New Exception("Problemas al procesar detalle. " & _MsgError)
            End If

            ' Upd.Clear on each pass gives every client guide its own fresh UPDATE keyed on that
            ' line's Guia_Cliente.
            For Each fila As DataRow In _Cols.Detalle.Rows
                Upd.Clear()
                Upd.Table = "Inv_Guia_Cliente_Encabezado"
                Upd.SetValue("Guia_Estado", New TValue("AP"))
                Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Upd.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(fila("Guia_Cliente")))
                If Not Upd.Execute Then
                    Throw New Exception("Problemas al procesar detalle. " & Upd.MSG_Error)
                End If
            Next

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            MENSAJES.Metodos.Save_Msg(Me, _MsgError, "DesAplicar")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists, one row per line, the transport guides in state "AP" or "IM" that carry client guides
    ''' of Param.Cliente that are still in state "TR". Each row pairs the transport guide number
    ''' with the client guide and its totals.
    ''' </summary>
    Public Function ConsultarXCliente(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            Selec.Selected(New TField("A", "Guia_Id", "Guia_Transportista"))
            Selec.Selected(New TField("C", "Guia_Id", "Guia_Cliente"))
            Selec.Selected(New TField("C", "Cliente_Id"))
            Selec.Selected(New TField("C", "Cliente_Nombre"))
            Selec.Selected(New TField("C", "Guia_Total_Cobro"))
            Selec.Selected(New TField("C", "Guia_Total_NoCobro"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
            Selec.From(New TFrom("Inv_Guia_Transportista_Detalle", "B", True))
            Selec.From(New TFrom("Inv_Guia_Cliente_Encabezado", "C", True))

            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TField("B", "Guia_Id"))
            Selec.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Selec.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            Selec.Where(New TField("B", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TField("C", "Guia_Id"))

            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' The sets are written here as literal SQL text lists, because these states are fixed
            ' rather than taken from input.
            Selec.Where(New TField("A", "Guia_Estado"), OperadoresFiltros.En, New TConjunto("'AP', 'IM'"))
            Selec.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            Selec.Where(New TField("C", "Guia_Estado"), OperadoresFiltros.En, New TConjunto("'TR'"))

            If Selec.Open Then
                Clear()
                _Data.Tables.Add(Selec.Data)
                _MsgError = ""
            Else
                Throw New Exception(Selec.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ConsultarXCliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of the first table in _Data into _Cols, mapping each Guia_ prefixed column onto
    ''' the matching property. In this class it is called only from ListKey, right after the header
    ''' query becomes that first table.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Guia_Id = .Item("Guia_Id")
            _Cols.Camion_Id = .Item("Camion_Id")
            _Cols.Chofer_Id = .Item("Chofer_Id")
            _Cols.Fecha_Salida = .Item("Guia_Fecha_Salida")
            _Cols.Fecha_Ingreso = .Item("Guia_Fecha_Ingreso")
            _Cols.Observacion = .Item("Guia_Observacion")
            _Cols.Estado = .Item("Guia_Estado")
            _Cols.Fecha_Crea = .Item("Guia_Fecha_Crea")
            _Cols.Usuario_Crea = .Item("Guia_Usuario_Crea")
            _Cols.Fecha_Modifica = .Item("Guia_Fecha_Modifica")
            _Cols.Usuario_Modifica = .Item("Guia_Usuario_Modifica")
            _Cols.Fecha_Aplica = .Item("Guia_Fecha_Aplica")
            _Cols.Usuario_Aplica = .Item("Guia_Usuario_Aplica")
            _Cols.Fecha_Imprime = .Item("Guia_Fecha_Imprime")
            _Cols.Usuario_Imprime = .Item("Guia_Usuario_Imprime")
            _Cols.Fecha_DesAplica = .Item("Guia_Fecha_DesAplica")
            _Cols.Usuario_DesAplica = .Item("Guia_Usuario_DesAplica")
            _Cols.Fecha_Liquida = .Item("Guia_Fecha_Liquida")
            _Cols.Usuario_Liquida = .Item("Guia_Usuario_Liquida")
        End With
    End Sub

    ''' <summary>
    ''' Returns the highest Guia_Id for the company and branch in _Cols plus one. For example, if
    ''' the highest is 41 it returns 42. Numbers are therefore counted per Emp_Id and Suc_Id, not
    ''' across the whole table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Selec As New TQuery(_Transaccion.Conexion)
        Selec.Selected(New TMax(New TField("A", "Guia_Id"), "Maximo"))
        Selec.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
        Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        If Selec.Open Then
            ' MAX over zero rows gives NULL, so the first guide of a company and branch gets
            ' number 1.
            If IsDBNull(Selec.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Selec.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Selec.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Replaces the stored detail of the guide in _Cols with the rows of _Cols.Detalle. It runs
    ''' inside the caller's transaction and neither commits nor rolls back itself; on failure it
    ''' only sets _MsgError and returns False, so the caller must throw to undo its work.
    ''' </summary>
    Private Function GuardaDetalle() As Boolean
        Try
            ' All existing lines for this key are removed first, so the insert loop below can
            ' number lines from 1 without colliding with old Detalle_Id values.
            Dim Dlt As New TDelete(_Transaccion.Conexion)
            Dlt.Table = "Inv_Guia_Transportista_Detalle"
            Dlt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Dlt.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Dlt.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not Dlt.Execute Then
                Throw New Exception(Dlt.MSG_Error)
            End If

            ' Lines are renumbered by their position in _Cols.Detalle. For example, three rows get
            ' 1, 2 and 3, whatever Detalle_Id they held before. Each row needs Guia_Cliente,
            ' Bulto_Fragil and Bulto_General columns.
            Dim Detalle_Id As Integer = 0
            For Each fila As DataRow In _Cols.Detalle.Rows
                Detalle_Id += 1

                Dim C As New TInsert(_Transaccion.Conexion)
                C.Table = "Inv_Guia_Transportista_Detalle"

                C.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                C.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                C.Into("Guia_Id", New TValue(_Cols.Guia_Id))
                C.Into("Detalle_Id", New TValue(Detalle_Id))
                C.Into("Detalle_Guia_Cliente", New TValue(fila("Guia_Cliente")))
                C.Into("Detalle_Bulto_Fragil", New TValue(fila("Bulto_Fragil")))
                C.Into("Detalle_Bulto_General", New TValue(fila("Bulto_General")))
                If Not C.Execute Then
                    Throw New Exception(C.MSG_Error)
                End If

                ' Only when the header state is "AP" is each referenced client guide set to "TR".
                ' With any other header state, the lines are saved and the client guides are left
                ' as they are.
                If _Cols.Estado = "AP" Then
                    Dim Upd As New TUpdate(_Transaccion.Conexion)
                    Upd.Table = "Inv_Guia_Cliente_Encabezado"
                    Upd.SetValue("Guia_Estado", New TValue("TR"))
                    Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    Upd.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(fila("Guia_Cliente")))
                    If Not Upd.Execute Then
                        Throw New Exception(Upd.MSG_Error)
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            ' No rollback happens here, because the transaction belongs to the caller.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma list of states into SQL text literals for an IN set. For example, "AP, 'IM',
    ''' O'K" becomes "'AP', 'IM', 'O''K'".
    ''' </summary>
    Private Function ListaTexto(ByVal Lista As String) As String
        Dim Partes As New List(Of String)
        For Each Item As String In Lista.Split(","c)
            Dim Valor As String = Item.Trim
            ' Entries that arrive already wrapped in single quotes are unwrapped first, so they
            ' are not quoted twice.
            If Valor.Length >= 2 AndAlso Valor.StartsWith("'") AndAlso Valor.EndsWith("'") Then
                Valor = Valor.Substring(1, Valor.Length - 2)
            End If
            ' Each single quote inside a value is doubled, which is how a quote is written inside
            ' an SQL string literal. The value is then wrapped in quotes.
            Partes.Add("'" & Valor.Replace("'", "''") & "'")
        Next
        Return String.Join(", ", Partes)
    End Function

    ''' <summary>
    ''' Turns a comma list of guide numbers into plain numeric text for an IN set. For example, " 3,
    ''' '7' ,12" becomes "3, 7, 12". An entry that Long.Parse rejects throws instead of being passed
    ''' on.
    ''' </summary>
    Private Function ListaNumeros(ByVal Lista As String) As String
        Dim Partes As New List(Of String)
        For Each Item As String In Lista.Split(","c)
            ' Spaces and surrounding single quotes are stripped, and then spaces again, so forms
            ' such as ' 7 ' parse too.
            Partes.Add(Long.Parse(Item.Trim.Trim("'"c).Trim).ToString())
        Next
        Return String.Join(", ", Partes)
    End Function

    ''' <summary>
    ''' Loads the detail lines of the guide keyed in _Cols into _Cols.Detalle. The table is named
    ''' "Detalle" and uses the same column layout as ConsultarDocumentos. Having no lines counts as
    ''' a failure.
    ''' </summary>
    Private Function CargaDetalle() As Boolean
        Try
            Dim Selec As New TQuery(_Transaccion.Conexion)
            Selec.Selected(New TField("A", "Emp_Id"))
            Selec.Selected(New TField("A", "Suc_Id"))
            Selec.Selected(New TField("A", "Guia_Id"))
            Selec.Selected(New TField("A", "Detalle_Id"))
            Selec.Selected(New TField("A", "Detalle_Guia_Cliente", "Guia_Cliente"))
            Selec.Selected(New TField("B", "Cliente_Id"))
            Selec.Selected(New TField("B", "Cliente_Nombre"))
            Selec.Selected(New TField("C", "Ruta_Nombre", "Ruta"))
            Selec.Selected(New TField("B", "Guia_Estado", "Estado"))
            Selec.Selected(New TField("B", "Guia_Total_Cobro", "Total_Cobro"))
            Selec.Selected(New TField("B", "Guia_Total_NoCobro", "Total_NoCobro"))
            Selec.Selected(New TField("B", "Guia_Fecha_Crea", "Fecha_Crea"))
            Selec.Selected(New TField("A", "Detalle_Bulto_Fragil", "Bulto_Fragil"))
            Selec.Selected(New TField("A", "Detalle_Bulto_General", "Bulto_General"))
            ' Stored lines come back with Incluir set to 1. The candidate rows from
            ' ConsultarDocumentos carry 0 in the same column.
            Selec.Selected(New TField("", "CAST(1 AS BIT)", "Incluir"))
            Selec.Selected(New TField("B", "Guia_Total_Peso_Cobro", "Total_Peso_Cobro"))
            Selec.Selected(New TField("B", "Guia_Total_Peso_NoCobro", "Total_Peso_NoCobro"))
            Selec.Selected(New TField("B", "Guia_Total_Volumen_Cobro", "Total_Volumen_Cobro"))
            Selec.Selected(New TField("B", "Guia_Total_Volumen_NoCobro", "Total_Volumen_NoCobro"))

            Selec.From(New TFrom("Inv_Guia_Transportista_Detalle", "A", True))
            Selec.From(New TFrom("Inv_Guia_Cliente_Encabezado", "B", True))
            Selec.From(New TFrom("INV_Ruta", "C", True))

            ' Each line must match its client guide, and that client guide must match a route in
            ' INV_Ruta. A line whose client guide or route has no matching row is not loaded.
            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Selec.Where(New TField("A", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TField("B", "Guia_Id"))
            Selec.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Selec.Where(New TField("B", "Cliente_Ruta"), OperadoresFiltros.Igual, New TField("C", "Ruta_Id"))

            Selec.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Selec.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Selec.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))

            If Selec.Open Then
                ' An empty detail is treated as an error, which makes ListKey and DesAplicar fail
                ' for a guide with no lines.
                If Selec.RowCount > 0 Then
                    Selec.Data.TableName = "Detalle"
                    ' A copy of the query result is stored, so _Cols.Detalle is its own table
                    ' rather than the one the query builder returned.
                    _Cols.Detalle = Selec.Data.Copy
                Else
                    Throw New Exception("No hay datos.")
                End If
            Else
                Throw New Exception(Selec.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "CargaDetalle")
            Return False
        End Try
    End Function

End Class
