' Reads and writes guías: a header in Inv_Guia_Cliente_Encabezado keyed by Emp_Id, Suc_Id and
' Guia_Id, with document lines in Inv_Guia_Cliente_Detalle. Record-level methods take their key
' from _Cols, while the search and report methods take a ParamFilter and leave their rows in the
' inherited _Data. Write methods open a transaction, throw on the first failed statement and roll
' back in the catch, returning False with the text in _MsgError. ConsultarDocumentos builds
' candidate lines in the layout that CargaDetalle loads and GuardaDetalle stores. Private helpers
' complete those lines and read the key from _Cols.Emp_Id and _Cols.Suc_Id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar

''' <summary>
''' Takes _Transaccion, _Data, _MsgError, _Eof and Clear from TManagerTable. Every method here runs
''' its statements on _Transaccion.Conexion unless it builds its own local TTransaction.
''' </summary>
Public Class TGuiaClienteEncabezado
    Inherits TManagerTable

    ''' <summary>
    ''' Current guía. Its key fields (Emp_Id, Suc_Id, Guia_Id) are the input of Modify, Remove,
    ''' ListKey, DesAplicar, CargaDetalle and ObtenerGuiaTransportista. Its Detalle table holds the
    ''' lines that GuardaDetalle writes. ConsultarDocumentos overwrites Emp_Id and Suc_Id as a side
    ''' effect.
    ''' </summary>
    Dim _Cols As TRegGuiaClienteEncabezado

    ''' <summary>
    ''' Delimiter inside each key string passed to Liquida_Guias. After splitting, index 0 is read
    ''' as Emp_Id, 1 as Suc_Id, 2 as the transporter guía and 3 as the client guía.
    ''' </summary>
    Private Const _Separador_Llave As String = "¤"

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty record, so Col can be filled and used before any load.
        _Cols = New TRegGuiaClienteEncabezado
    End Sub

    ''' <summary>
    ''' The setter swaps the object that every method reads from. Record_Load and Initialize change
    ''' the current object in place, so a reference taken earlier from Col sees those changes.
    ''' </summary>
    Public Property Col As TRegGuiaClienteEncabezado
        Get
            Return _Cols
        End Get
        Set(value As TRegGuiaClienteEncabezado)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the header and then its lines in one transaction. Guia_Id is generated here, not
    ''' taken from the caller. _Cols.Detalle must hold a table with the layout GuardaDetalle reads;
    ''' if Detalle is Nothing, its loop throws and the whole insert is rolled back.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' GetNext_Identity gives MAX(Guia_Id)+1 for this Emp_Id and Suc_Id, on the same
            ' transaction connection as the inserts that follow. On a query failure it throws
            ' rather than returning, which lands in the catch below. After a rollback,
            ' _Cols.Guia_Id still holds the number taken here.
            _Cols.Guia_Id = GetNext_Identity()
            Dim _Inserta As New TInsert(_Transaccion.Conexion)
            _Inserta.Table = "Inv_Guia_Cliente_Encabezado"
            _Inserta.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Inserta.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Inserta.Into("Guia_Id", New TValue(_Cols.Guia_Id))
            _Inserta.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _Inserta.Into("Cliente_Nombre", New TValue(_Cols.Cliente_Nombre))
            _Inserta.Into("Cliente_Direccion", New TValue(_Cols.Cliente_Direccion))
            _Inserta.Into("Cliente_Telefono", New TValue(_Cols.Cliente_Telefono))
            _Inserta.Into("Cliente_Ruta", New TValue(_Cols.Cliente_Ruta))
            ' The record property Estado feeds column Guia_Estado. The same Guia_ prefix is
            ' dropped for the totals, dates and users below, and Record_Load maps them back the
            ' other way.
            _Inserta.Into("Guia_Estado", New TValue(_Cols.Estado))
            _Inserta.Into("Guia_Total_Cobro", New TValue(_Cols.Total_Cobro))
            _Inserta.Into("Guia_Total_NoCobro", New TValue(_Cols.Total_NoCobro))
            _Inserta.Into("Guia_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            _Inserta.Into("Guia_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            _Inserta.Into("Guia_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))
            _Inserta.Into("Guia_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            _Inserta.Into("Guia_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            _Inserta.Into("Guia_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            _Inserta.Into("Guia_Fecha_Imprime", New TValue(_Cols.Fecha_Imprime))
            _Inserta.Into("Guia_Usuario_Imprime", New TValue(_Cols.Usuario_Imprime))
            _Inserta.Into("Guia_Fecha_Liquida", New TValue(_Cols.Fecha_Liquida))
            _Inserta.Into("Guia_Usuario_Liquida", New TValue(_Cols.Usuario_Liquida))
            _Inserta.Into("Guia_Total_Peso_Cobro", New TValue(_Cols.Total_Peso_Cobro))
            _Inserta.Into("Guia_Total_Peso_NoCobro", New TValue(_Cols.Total_Peso_NoCobro))
            _Inserta.Into("Guia_Total_Volumen_Cobro", New TValue(_Cols.Total_Volumen_Cobro))
            _Inserta.Into("Guia_Total_Volumen_NoCobro", New TValue(_Cols.Total_Volumen_NoCobro))
            ' Execute reports failure by returning False, with the text in MSG_Error. Raising an
            ' exception here sends control to the single rollback in the catch.
            If Not _Inserta.Execute Then
                Throw New Exception(_Inserta.MSG_Error)
            End If
            ' Lines are written only after the header exists, under the key just assigned.
            ' GuardaDetalle stores its error in _MsgError instead of throwing, so the error is
            ' rethrown here to reach the rollback.
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Insert = True
        Catch ex As Exception
            ' The rollback covers the header insert and any detail rows already inserted, so a
            ' failure on the third line leaves neither table changed.
            _Transaccion.RollBack()
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the header for the key in _Cols, then replaces all its
    ''' lines. Emp_Id, Suc_Id and Guia_Id appear only in the WHERE, so a guía cannot be moved to
    ''' another key here. Creation dates and users are rewritten too, so _Cols must still hold the
    ''' values loaded by ListKey or those are overwritten.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim _Modifica As New TUpdate(_Transaccion.Conexion)
            _Modifica.Table = "Inv_Guia_Cliente_Encabezado"
            _Modifica.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _Modifica.SetValue("Cliente_Nombre", New TValue(_Cols.Cliente_Nombre))
            _Modifica.SetValue("Cliente_Direccion", New TValue(_Cols.Cliente_Direccion))
            _Modifica.SetValue("Cliente_Telefono", New TValue(_Cols.Cliente_Telefono))
            _Modifica.SetValue("Cliente_Ruta", New TValue(_Cols.Cliente_Ruta))
            _Modifica.SetValue("Guia_Estado", New TValue(_Cols.Estado))
            _Modifica.SetValue("Guia_Total_Cobro", New TValue(_Cols.Total_Cobro))
            _Modifica.SetValue("Guia_Total_NoCobro", New TValue(_Cols.Total_NoCobro))
            _Modifica.SetValue("Guia_Fecha_Crea", New TValue(_Cols.Fecha_Crea))
            _Modifica.SetValue("Guia_Usuario_Crea", New TValue(_Cols.Usuario_Crea))
            _Modifica.SetValue("Guia_Fecha_Modifica", New TValue(_Cols.Fecha_Modifica))
            _Modifica.SetValue("Guia_Usuario_Modifica", New TValue(_Cols.Usuario_Modifica))
            _Modifica.SetValue("Guia_Fecha_Aplica", New TValue(_Cols.Fecha_Aplica))
            _Modifica.SetValue("Guia_Usuario_Aplica", New TValue(_Cols.Usuario_Aplica))
            _Modifica.SetValue("Guia_Fecha_Imprime", New TValue(_Cols.Fecha_Imprime))
            _Modifica.SetValue("Guia_Usuario_Imprime", New TValue(_Cols.Usuario_Imprime))
            _Modifica.SetValue("Guia_Fecha_Liquida", New TValue(_Cols.Fecha_Liquida))
            _Modifica.SetValue("Guia_Usuario_Liquida", New TValue(_Cols.Usuario_Liquida))
            _Modifica.SetValue("Guia_Total_Peso_Cobro", New TValue(_Cols.Total_Peso_Cobro))
            _Modifica.SetValue("Guia_Total_Peso_NoCobro", New TValue(_Cols.Total_Peso_NoCobro))
            _Modifica.SetValue("Guia_Total_Volumen_Cobro", New TValue(_Cols.Total_Volumen_Cobro))
            _Modifica.SetValue("Guia_Total_Volumen_NoCobro", New TValue(_Cols.Total_Volumen_NoCobro))
            _Modifica.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Modifica.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Modifica.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not _Modifica.Execute Then
                Throw New Exception(_Modifica.MSG_Error)
            End If
            ' GuardaDetalle deletes every stored line and reinserts _Cols.Detalle numbered from 1,
            ' so afterwards the lines match the in-memory table and its row order.
            If Not GuardaDetalle() Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Modify = True
        Catch ex As Exception
            _Transaccion.RollBack()
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the lines first and then the header, both filtered by the full key in _Cols and
    ''' inside one transaction. Either both tables lose the guía or, on any failure, neither does.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim _Borra As New TDelete(_Transaccion.Conexion)
            _Borra.Clear()
            _Borra.Table = "Inv_Guia_Cliente_Detalle"
            _Borra.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Borra.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Borra.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not _Borra.Execute Then
                Throw New Exception(_Borra.MSG_Error)
            End If
            _Borra.Clear()
            _Borra.Table = "Inv_Guia_Cliente_Encabezado"
            _Borra.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Borra.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Borra.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not _Borra.Execute Then
                Throw New Exception(_Borra.MSG_Error)
            End If
            _Transaccion.Commit()
            Remove = True
        Catch ex As Exception
            _Transaccion.RollBack()
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Remove = False
        End Try

    End Function

    ''' <summary>
    ''' Loads one guía by the full key in _Cols into _Data and _Cols, then loads its lines into
    ''' _Cols.Detalle. Returns True only when the header and at least one line exist. CargaDetalle
    ''' throws "No hay datos." for a guía without lines, so such a guía makes ListKey fail even
    ''' though its header was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Guia_Id"))
            Qry.Selected(New TField("A", "Cliente_Id"))
            Qry.Selected(New TField("A", "Cliente_Nombre"))
            Qry.Selected(New TField("A", "Cliente_Direccion"))
            Qry.Selected(New TField("A", "Cliente_Telefono"))
            Qry.Selected(New TField("A", "Cliente_Ruta"))
            Qry.Selected(New TField("A", "Guia_Estado"))
            Qry.Selected(New TField("A", "Guia_Total_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Fecha_Crea"))
            Qry.Selected(New TField("A", "Guia_Usuario_Crea"))
            Qry.Selected(New TField("A", "Guia_Fecha_Modifica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Modifica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Aplica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Imprime"))
            Qry.Selected(New TField("A", "Guia_Usuario_Imprime"))
            Qry.Selected(New TField("A", "Guia_Fecha_Liquida"))
            Qry.Selected(New TField("A", "Guia_Usuario_Liquida"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_NoCobro"))
            ' The columns keep their table names, with no aliases, because Record_Load reads them
            ' by exactly those names.
            Qry.From(New TFrom("Inv_Guia_Cliente_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Qry.Open Then
                ' Clear is called before the result is added, and Record_Load then copies row 0 of
                ' the first table into _Cols.
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qry.Data)
                    Record_Load()

                    ' Detalle is dropped before reloading. CargaDetalle assigns it only on
                    ' success, so after a failure the record never pairs this header with lines of
                    ' a previously loaded guía.
                    _Cols.Detalle = Nothing
                    If Me.CargaDetalle Then
                        ListKey = True
                    Else
                        Throw New Exception("Problemas al cargar el detalle de la guía. " & _MsgError)
                    End If

                Else
                    ' On no match, _Eof is set and Initialize resets _Cols, so it no longer holds
                    ' the requested key. The method then returns False with "No hay datos" in
                    ' _MsgError.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    ListKey = False
                End If
            Else
                ' A failed Open is passed to Save_Msg as well as returned as False. Unlike the
                ' write methods, there is no transaction to undo.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same key lookup as ListKey but only leaves the rows in _Data. It returns True even
    ''' when nothing matches, with _Eof telling the two cases apart. It resets _Cols through
    ''' Initialize instead of loading the row, so Col does not reflect what was read and no lines
    ''' are loaded.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Guia_Id"))
            Qry.Selected(New TField("A", "Cliente_Id"))
            Qry.Selected(New TField("A", "Cliente_Nombre"))
            Qry.Selected(New TField("A", "Cliente_Direccion"))
            Qry.Selected(New TField("A", "Cliente_Telefono"))
            Qry.Selected(New TField("A", "Cliente_Ruta"))
            Qry.Selected(New TField("A", "Guia_Estado"))
            Qry.Selected(New TField("A", "Guia_Total_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Fecha_Crea"))
            Qry.Selected(New TField("A", "Guia_Usuario_Crea"))
            Qry.Selected(New TField("A", "Guia_Fecha_Modifica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Modifica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Aplica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Aplica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Imprime"))
            Qry.Selected(New TField("A", "Guia_Usuario_Imprime"))
            Qry.Selected(New TField("A", "Guia_Fecha_Liquida"))
            Qry.Selected(New TField("A", "Guia_Usuario_Liquida"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_NoCobro"))
            Qry.From(New TFrom("Inv_Guia_Cliente_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Qry.Open Then
                If Qry.RowCount <= 0 Then
                    _Eof = True
                Else
                    _Eof = False
                End If
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                Me._Cols.Initialize()
                List = True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                List = False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            List = False
        End Try
    End Function

    ''' <summary>
    ''' Searches the headers of one Emp_Id and Suc_Id, with optional filters from Param, and leaves
    ''' the rows in _Data. Columns after Cliente_Ruta are aliased without the Guia_ prefix, which
    ''' gives the names of the _Cols properties. Because of those aliases the result does not fit
    ''' Record_Load, which expects the raw column names.
    ''' </summary>
    Public Function Consultar(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Guia_Id"))
            Qry.Selected(New TField("A", "Cliente_Id"))
            Qry.Selected(New TField("A", "Cliente_Nombre"))
            Qry.Selected(New TField("A", "Cliente_Direccion"))
            Qry.Selected(New TField("A", "Cliente_Telefono"))
            Qry.Selected(New TField("A", "Cliente_Ruta"))
            Qry.Selected(New TField("A", "Guia_Estado", "Estado"))
            Qry.Selected(New TField("A", "Guia_Total_Cobro", "Total_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_NoCobro", "Total_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Fecha_Crea", "Fecha_Crea"))
            Qry.Selected(New TField("A", "Guia_Usuario_Crea", "Usuario_Crea"))
            Qry.Selected(New TField("A", "Guia_Fecha_Modifica", "Fecha_Modifica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Modifica", "Usuario_Modifica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Aplica", "Fecha_Aplica"))
            Qry.Selected(New TField("A", "Guia_Usuario_Aplica", "Usuario_Aplica"))
            Qry.Selected(New TField("A", "Guia_Fecha_Imprime", "Fecha_Imprime"))
            Qry.Selected(New TField("A", "Guia_Usuario_Imprime", "Usuario_Imprime"))
            Qry.Selected(New TField("A", "Guia_Fecha_Liquida", "Fecha_Liquida"))
            Qry.Selected(New TField("A", "Guia_Usuario_Liquida", "Usuario_Liquida"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_Cobro", "Total_Peso_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Peso_NoCobro", "Total_Peso_NoCobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_Cobro", "Total_Volumen_Cobro"))
            Qry.Selected(New TField("A", "Guia_Total_Volumen_NoCobro", "Total_Volumen_NoCobro"))
            Qry.From(New TFrom("Inv_Guia_Cliente_Encabezado", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' Both date bounds are inclusive. With Filtrar_x_Fecha off, no date condition is added
            ' at all.
            If Param.Filtrar_x_Fecha Then
                Qry.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                Qry.Where(New TField("A", "Guia_Fecha_Crea"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
            End If
            ' Zero or negative values mean no filter, so Param.Guia = 0 returns every guía that
            ' passes the other conditions. The same holds for Param.Cliente below.
            If Param.Guia > 0 Then
                Qry.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(Param.Guia))
            End If
            ' Param.Estado is handed whole to TConjunto for an IN condition, so it must already be
            ' in the list form TConjunto expects. A blank or all-space string skips the filter.
            If Param.Estado.Trim <> "" Then
                Qry.Where(New TField("A", "Guia_Estado"), OperadoresFiltros.En, New TConjunto(Param.Estado))
            End If
            If Param.Cliente > 0 Then
                Qry.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            End If
            If Qry.Open Then
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Consultar = True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consultar")
            _MsgError = ex.Message
            Consultar = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the candidate lines for a guía: documents of Param.Cliente on route Param.ClienteRuta
    ''' from Factura_Encabezado and Ticket_Encabezado, each joined to its prefactura. The result has
    ''' the same columns, in the same order, as CargaDetalle, so it can become _Cols.Detalle and be
    ''' saved by GuardaDetalle. Documents already on another guía that is not 'LI' are dropped. The
    ''' CxC check, weight and volume, and Tiene_Documentos are then applied in turn.
    ''' </summary>
    Public Function ConsultarDocumentos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Facturas As New TQuery(_Transaccion.Conexion)
            With Facturas
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                ' Constant columns are cast to fixed SQL types so both halves of the UNION ALL
                ' line up and every row gets the same column types. Param.Guia is written into the
                ' SQL text, e.g. 87 becomes CAST(87 AS INT), so each row is already tagged with
                ' the guía being edited. Detalle_Id is 0 until GuardaDetalle numbers the lines,
                ' Cobro starts at 1 and Incluir at 0.
                .Selected(New TField("", "CAST(" & Param.Guia & " AS INT)", "Guia_Id"))
                .Selected(New TField("", "CAST(0 AS SMALLINT)", "Detalle_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Saldo", "Monto"))
                .Selected(New TField("", "CAST(1 AS BIT)", "Cobro"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Despacho"))
                .Selected(New TField("A", "Factura_Fecha", "Fecha_Crea"))
                .Selected(New TField("B", "Prefactura_Transporte_Fecha", "Fecha_Entrega"))
                .Selected(New TField("B", "Prefactura_Cliente"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Tiene_Documentos"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Incluir"))
                .Selected(New TField("B", "Prefactura_Id"))
                .Selected(New TField("", "CAST(0 AS DECIMAL(18,4))", "Peso"))
                .Selected(New TField("", "CAST(0 AS DECIMAL(18,4))", "Volumen"))
                .From(New TFrom("Factura_Encabezado", "A", True))
                .From(New TFrom("PV_Prefactura_Encabezado", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TField("B", "Prefactura_Id"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                ' Without a specific TipoDoc, the query takes the set 1, 4. The second query
                ' repeats the same default, so the two must be changed together.
                If Param.TipoDoc > 0 Then
                    .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))
                Else
                    .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1, 4"))
                End If
                If Param.Caja > 0 Then
                    .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                End If
                If Param.Factura > 0 Then
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Factura))
                End If
                ' Cliente and route have no zero check, unlike Caja and Factura, so both are
                ' always part of the filter.
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
                .Where(New TField("B", "Prefactura_Cliente_Ruta"), OperadoresFiltros.Igual, New TValue(Param.ClienteRuta))
                If Param.Filtrar_x_Fecha Then
                    .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                End If
                ' This Factura_Saldo > 0 condition filters on the stored balance.
                ' VerificaDocumentosCxC later replaces Monto with the CxC balance and applies the
                ' same rule again to that figure.
                If Param.IncluirSinSaldo = False Then
                    .Where(New TField("A", "Factura_Saldo"), OperadoresFiltros.Mayor, New TValue(0))
                End If
            End With

            ' Same shape as Facturas but reading Ticket_Encabezado. Every column name and type
            ' must match the first query position by position for the union to open.
            Dim Notas_Credito As New TQuery(_Transaccion.Conexion)
            With Notas_Credito
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("", "CAST(" & Param.Guia & " AS INT)", "Guia_Id"))
                .Selected(New TField("", "CAST(0 AS SMALLINT)", "Detalle_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Factura_Saldo", "Monto"))
                .Selected(New TField("", "CAST(1 AS BIT)", "Cobro"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Despacho"))
                .Selected(New TField("A", "Factura_Fecha", "Fecha_Crea"))
                .Selected(New TField("B", "Prefactura_Transporte_Fecha", "Fecha_Entrega"))
                .Selected(New TField("B", "Prefactura_Cliente"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Tiene_Documentos"))
                .Selected(New TField("", "CAST(0 AS BIT)", "Incluir"))
                .Selected(New TField("B", "Prefactura_Id"))
                .Selected(New TField("", "CAST(0 AS DECIMAL(18,4))", "Peso"))
                .Selected(New TField("", "CAST(0 AS DECIMAL(18,4))", "Volumen"))
                .From(New TFrom("Ticket_Encabezado", "A", True))
                .From(New TFrom("PV_Prefactura_Encabezado", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                .Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TField("B", "Prefactura_Id"))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                If Param.TipoDoc > 0 Then
                    .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.TipoDoc))
                Else
                    .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1, 4"))
                End If
                If Param.Caja > 0 Then
                    .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                End If
                If Param.Factura > 0 Then
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Factura))
                End If
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
                .Where(New TField("B", "Prefactura_Cliente_Ruta"), OperadoresFiltros.Igual, New TValue(Param.ClienteRuta))
                If Param.Filtrar_x_Fecha Then
                    .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    .Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
                End If
                If Param.IncluirSinSaldo = False Then
                    .Where(New TField("A", "Factura_Saldo"), OperadoresFiltros.Mayor, New TValue(0))
                End If
            End With

            Dim Qry As New TUnion(_Transaccion.Conexion)
            ' UNION ALL keeps every row from both queries, so a document key found in both sources
            ' appears twice.
            Qry.Aplicar_Union_All = True
            Qry.AddSql(Facturas)
            Qry.AddSql(Notas_Credito)
            ' Each candidate from the union is checked below with its own query, so the number of
            ' round trips grows with the number of documents found.
            If Qry.Open Then
                ' Clone copies only the columns, so tmpDocumentos starts empty and receives only
                ' the rows that pass the check below.
                Dim tmpDocumentos As DataTable = Qry.Data.Clone
                For Each Fila As DataRow In Qry.Data.Rows
                    ' Looks for any guía other than Param.Guia whose state is not 'LI' and that
                    ' already lists this document with Detalle_Cobro = 1. Lines on the guía being
                    ' edited are not counted, so reopening guía 87 still shows its own documents.
                    ' A document held for cobro on open guía 90 is hidden, and once 90 is 'LI' it
                    ' is offered again.
                    Dim _Qry_Verifica_Estado_Guia As New TQuery(_Transaccion.Conexion)
                    _Qry_Verifica_Estado_Guia.Selected(New TField("", "TOP 1 E.Guia_Id", "Guia_Id"))
                    _Qry_Verifica_Estado_Guia.From(New TFrom("Inv_Guia_Cliente_Encabezado", "E", True))
                    _Qry_Verifica_Estado_Guia.From(New TFrom("Inv_Guia_Cliente_Detalle", "D", True))
                    _Qry_Verifica_Estado_Guia.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                    _Qry_Verifica_Estado_Guia.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
                    _Qry_Verifica_Estado_Guia.Where(New TField("E", "Guia_Id"), OperadoresFiltros.Igual, New TField("D", "Guia_Id"))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Id")))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Guia_Id"), OperadoresFiltros.Diferente, New TValue(Param.Guia))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Fila("TipoDoc_Id")))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Fila("Caja_Id")))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Fila("Factura_Id")))
                    _Qry_Verifica_Estado_Guia.Where(New TField("E", "Guia_Estado"), OperadoresFiltros.Diferente, New TValue("'LI'"))
                    _Qry_Verifica_Estado_Guia.Where(New TField("D", "Detalle_Cobro"), OperadoresFiltros.Igual, New TValue(1))
                    If _Qry_Verifica_Estado_Guia.Open Then
                        ' Only a zero-row answer keeps the document. ImportRow copies the row,
                        ' values included, into the cloned table.
                        If _Qry_Verifica_Estado_Guia.RowCount = 0 Then
                            tmpDocumentos.ImportRow(Fila)
                        End If
                    Else
                        Throw New Exception(_Qry_Verifica_Estado_Guia.MSG_Error)
                    End If
                Next
                ' The helpers below read the key from _Cols, not from Param, so these two fields
                ' are overwritten with the search's Emp_Id and Suc_Id first. Guia_Id in _Cols is
                ' left as it was.
                _Cols.Emp_Id = Param.Empresa
                _Cols.Suc_Id = Param.Sucursal
                ' The order matters. VerificaDocumentosCxC replaces tmpDocumentos through ByRef
                ' with a filtered copy, so weight, volume and the document flag are looked up only
                ' for the surviving rows. One surviving document without a matching despacho makes
                ' DeterminaPesoVolumen fail, and then the whole call returns False.
                If Not VerificaDocumentosCxC(tmpDocumentos, Param) Then
                    Throw New Exception(_MsgError)
                End If
                If Not DeterminaPesoVolumen(tmpDocumentos) Then
                    Throw New Exception(_MsgError)
                End If
                If DeterminaTieneDocumentos(tmpDocumentos) Then
                    ' Tables.Clear removes every table from _Data, not only the previous result,
                    ' before the Detalle table is added.
                    _Data.Tables.Clear()
                    tmpDocumentos.TableName = "Detalle"
                    _Data.Tables.Add(tmpDocumentos)
                Else
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ConsultarDocumentos")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks every guía in Param.Guias as 'IM', with the server's current time and Param.Usuario,
    ''' then reads those guías with their lines for the report, all in one transaction. Commit
    ''' happens only after the report query opens, so a failed read rolls the state change back too.
    ''' Rows are ordered by key and Detalle_Id, so each guía's lines come together and in sequence.
    ''' </summary>
    Public Function Imprimir(ByVal Param As ParamFilter) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim _Modifica As New TUpdate(_Transaccion.Conexion)
            _Modifica.Table = "Inv_Guia_Cliente_Encabezado"
            _Modifica.SetValue("Guia_Estado", New TValue("'IM'"))
            ' GETDATE() is passed as a TField, the same way CAST expressions are passed elsewhere
            ' in this class. It therefore goes into the statement as an expression and is
            ' evaluated by the database rather than sent as a value.
            _Modifica.SetValue("Guia_Fecha_Imprime", New TField("GETDATE()"))
            _Modifica.SetValue("Guia_Usuario_Imprime", New TValue(Param.Usuario))
            _Modifica.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Modifica.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            _Modifica.Where(New TField("Guia_Id"), OperadoresFiltros.En, New TConjunto(Param.Guias))
            If Not _Modifica.Execute Then
                Throw New Exception(_Modifica.MSG_Error)
            End If
            ' The read runs on the same transaction connection, so it already sees the 'IM' state,
            ' date and user written above.
            Dim _Informe As New TQuery(_Transaccion.Conexion)
            _Informe.Selected(New TField("E", "Emp_Id"))
            _Informe.Selected(New TField("E", "Suc_Id"))
            _Informe.Selected(New TField("E", "Guia_Id"))
            _Informe.Selected(New TField("E", "Cliente_Id"))
            _Informe.Selected(New TField("E", "Cliente_Nombre"))
            _Informe.Selected(New TField("E", "Cliente_Direccion"))
            _Informe.Selected(New TField("E", "Cliente_Telefono"))
            _Informe.Selected(New TField("E", "Cliente_Ruta"))
            _Informe.Selected(New TField("E", "Guia_Estado"))
            _Informe.Selected(New TField("E", "Guia_Total_Cobro"))
            _Informe.Selected(New TField("E", "Guia_Total_NoCobro"))
            _Informe.Selected(New TField("E", "Guia_Fecha_Crea"))
            _Informe.Selected(New TField("E", "Guia_Usuario_Crea"))
            _Informe.Selected(New TField("E", "Guia_Fecha_Modifica"))
            _Informe.Selected(New TField("E", "Guia_Usuario_Modifica"))
            _Informe.Selected(New TField("E", "Guia_Fecha_Aplica"))
            _Informe.Selected(New TField("E", "Guia_Usuario_Aplica"))
            _Informe.Selected(New TField("E", "Guia_Fecha_Imprime"))
            _Informe.Selected(New TField("E", "Guia_Usuario_Imprime"))
            _Informe.Selected(New TField("E", "Guia_Fecha_Liquida"))
            _Informe.Selected(New TField("E", "Guia_Usuario_Liquida"))
            _Informe.Selected(New TField("E", "Guia_Total_Peso_Cobro"))
            _Informe.Selected(New TField("E", "Guia_Total_Peso_NoCobro"))
            _Informe.Selected(New TField("E", "Guia_Total_Volumen_Cobro"))
            _Informe.Selected(New TField("E", "Guia_Total_Volumen_NoCobro"))
            _Informe.Selected(New TField("D", "Detalle_Id"))
            _Informe.Selected(New TField("D", "TipoDoc_Id"))
            _Informe.Selected(New TField("D", "Caja_Id"))
            _Informe.Selected(New TField("D", "Factura_Id"))
            _Informe.Selected(New TField("D", "Detalle_Monto"))
            _Informe.Selected(New TField("D", "Detalle_Cobro"))
            _Informe.Selected(New TField("D", "Detalle_Despacho"))
            _Informe.Selected(New TField("D", "Detalle_Fecha_Crea"))
            _Informe.Selected(New TField("D", "Detalle_Fecha_Entrega"))
            _Informe.From(New TFrom("Inv_Guia_Cliente_Encabezado", "E", True))
            _Informe.From(New TFrom("Inv_Guia_Cliente_Detalle", "D", True))
            _Informe.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            _Informe.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            _Informe.Where(New TField("E", "Guia_Id"), OperadoresFiltros.Igual, New TField("D", "Guia_Id"))
            _Informe.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Informe.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            _Informe.Where(New TField("E", "Guia_Id"), OperadoresFiltros.En, New TConjunto(Param.Guias))
            _Informe.OrdenBy("E", "Emp_Id", TipoOrden.Ascendente)
            _Informe.OrdenBy("E", "Suc_Id", TipoOrden.Ascendente)
            _Informe.OrdenBy("E", "Guia_Id", TipoOrden.Ascendente)
            _Informe.OrdenBy("D", "Detalle_Id", TipoOrden.Ascendente)
            If _Informe.Open Then
                Clear()
                _Data.Tables.Add(_Informe.Data)
                _MsgError = ""
            Else
                Throw New Exception(_Informe.MSG_Error)
            End If
            _Transaccion.Commit()
            Imprimir = True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Imprimir")
            Imprimir = False
        End Try
    End Function

    ''' <summary>
    ''' Sets each client guía given in pGuiasCliente to LI. After each one, it checks the
    ''' transporter guía that the key names. When none of that transporter guía's client guías is
    ''' still outside LI, the transporter guía is set to LI as well. Everything runs in one
    ''' transaction, so a failure on any key rolls back every guía updated before it.
    ''' </summary>
    Public Function Liquida_Guias(pGuias_Transportista() As String, ByVal pGuiasCliente() As String, ByVal Param As ParamFilter) As Boolean
        Dim _Ok As Boolean = False
        Dim _Fila As Integer
        Dim _Guia_Transportista As Integer = -1
        Try
            '-------- Recorre las Guias cliente escogidas para liquidar
            Dim Qry As New TUpdate(_Transaccion.Conexion)
            Dim Qry_Ver_Estado_Guia As New TQuery(_Transaccion.Conexion)
            _Transaccion.BeginTransaction()
            For _Fila = 0 To pGuiasCliente.Length - 1
                ' Example: "3¤5¤12¤87" gives Emp_Id 3, Suc_Id 5, transporter guía 12 and client
                ' guía 87. A string with fewer than four parts makes an index fail and rolls back
                ' the whole call.
                Dim pGuia_Cliente As String() = Split(pGuiasCliente(_Fila).ToString, _Separador_Llave)
                Qry.Clear()
                Qry.Table = "Inv_Guia_Cliente_Encabezado"
                Qry.SetValue("Guia_Estado", New TValue("LI"))
                Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(0))))
                Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(1))))
                Qry.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(3))))
                If Not Qry.Execute Then
                    Throw New Exception(Qry.MSG_Error)
                End If
                ' The transporter guía comes from the key string, not from the database.
                ' ObtenerGuiaTransportista is the method that reads it from
                ' Inv_Guia_Transportista_Detalle.
                _Guia_Transportista = CInt(pGuia_Cliente(2))
                Qry_Ver_Estado_Guia.Clear()
                Qry_Ver_Estado_Guia.Selected(New TField("A", "Emp_Id"))
                Qry_Ver_Estado_Guia.Selected(New TField("A", "Suc_Id"))
                Qry_Ver_Estado_Guia.Selected(New TField("A", "Guia_Id", "Guia_Transportista"))
                Qry_Ver_Estado_Guia.Selected(New TField("C", "Guia_Id", "Guia_Cliente"))
                Qry_Ver_Estado_Guia.Selected(New TField("C", "Cliente_Id"))
                Qry_Ver_Estado_Guia.Selected(New TField("C", "Cliente_Nombre"))
                Qry_Ver_Estado_Guia.Selected(New TField("C", "Guia_Total_Cobro"))
                Qry_Ver_Estado_Guia.Selected(New TField("C", "Guia_Total_NoCobro"))
                Qry_Ver_Estado_Guia.From(New TFrom("Inv_Guia_Transportista_Encabezado", "A", True))
                Qry_Ver_Estado_Guia.From(New TFrom("Inv_Guia_Transportista_Detalle", "B", True))
                ' Joins the transporter header to its detail, and each detail to the client guía
                ' it names through Detalle_Guia_Cliente. Only client guías whose state is not LI
                ' are kept.
                Qry_Ver_Estado_Guia.From(New TFrom("Inv_Guia_Cliente_Encabezado", "C", True))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TField("B", "Guia_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("B", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TField("C", "Guia_Id"))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(0))))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(1))))
                Qry_Ver_Estado_Guia.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Guia_Transportista))
                Qry_Ver_Estado_Guia.Where(New TField("C", "Guia_Estado"), OperadoresFiltros.Diferente, New TConjunto("'LI'"))
                ' The check runs after this client guía's update on the same transaction, so it
                ' already sees that guía as LI. Example: transporter guía 12 carries client guías
                ' 87 and 88. Liquidating only 87 leaves 88 in the result and 12 unchanged, while
                ' passing both in one call updates 12 on the second pass. If Open fails, the
                ' condition is false and the loop moves on.
                If Qry_Ver_Estado_Guia.Open AndAlso Qry_Ver_Estado_Guia.RowCount = 0 Then
                    '------ Actualiza guia transportista
                    Qry.Clear()
                    Qry.Table = "Inv_Guia_Transportista_Encabezado"
                    Qry.SetValue("Guia_Estado", New TValue("LI"))
                    Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(0))))
                    Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Int(pGuia_Cliente(1))))
                    Qry.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Guia_Transportista))
                    If Not Qry.Execute Then
                        Throw New Exception(Qry.MSG_Error)
                    End If
                End If
            Next
            _Transaccion.Commit()
            _Ok = True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            ' This catch returns directly, so the _Ok assignment below runs only on success. No
            ' Save_Msg call is made in this method.
            Return False
        End Try
        Liquida_Guias = _Ok
    End Function

    ''' <summary>
    ''' Reads the stored lines of the guías in Param.Guias, aliased to the names CargaDetalle uses.
    ''' The prefactura, Tiene_Documentos and Incluir columns are absent, so the result is not the
    ''' full Detalle layout.
    ''' </summary>
    Public Function ConsultarDocumentosRecibo(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Guia_Id"))
            Qry.Selected(New TField("A", "Detalle_Id"))
            Qry.Selected(New TField("A", "TipoDoc_Id"))
            Qry.Selected(New TField("A", "Caja_Id"))
            Qry.Selected(New TField("A", "Factura_Id"))
            Qry.Selected(New TField("A", "Detalle_Monto", "Monto"))
            Qry.Selected(New TField("A", "Detalle_Cobro", "Cobro"))
            Qry.Selected(New TField("A", "Detalle_Despacho", "Despacho"))
            Qry.Selected(New TField("A", "Detalle_Fecha_Crea", "Fecha_Crea"))
            Qry.Selected(New TField("A", "Detalle_Fecha_Entrega", "Fecha_Entrega"))
            Qry.Selected(New TField("A", "Detalle_Peso", "Peso"))
            Qry.Selected(New TField("A", "Detalle_Volumen", "Volumen"))
            Qry.From(New TFrom("Inv_Guia_Cliente_Detalle", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Qry.Where(New TField("A", "Guia_Id"), OperadoresFiltros.En, New TConjunto(Param.Guias))
            ' This method only reads, so unlike Imprimir it starts no transaction.
            If Qry.Open Then
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ConsultarDocumentosRecibo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the credit notes tied to one document through TCXCRecibo, on a connection built from
    ''' GalvoVel.Facturacion. The local _Transaccion hides the inherited one, so nothing here runs
    ''' on this object's connection. The document number is Sucursal-Caja-Factura, e.g. 5, 2 and
    ''' 1001 give "5-2-1001". Param.Cadena, not Param.Empresa, selects the company.
    ''' </summary>
    Public Function ConsultarDocumentosDetalle(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _Transaccion As New TTransaction(WELVAVEX.AccesoDatos.GalvoVel.Facturacion.ToString, "")
            Dim _Recibos As New TCXCRecibo(_Transaccion.Conexion)
            _Recibos.Col.Emp_Id = Param.Cadena
            _Recibos.Col.tipodoc = 1
            _Recibos.Col.Numero = Param.Sucursal.ToString & "-" & Param.Caja.ToString & "-" & Param.Factura.ToString()
            If _Recibos.Obtener_Notas_Credito_Asociadas Then
                _Data.Tables.Clear()
                ' Copy is needed because a DataTable that belongs to one DataSet cannot be added
                ' to another. The copy also leaves _Data independent of the TCXCRecibo object's
                ' data.
                _Data.Tables.Add(_Recibos.Data.Tables(0).Copy)
            Else
                Throw New Exception("Error al determinar recibos. " & _Recibos.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ConsultarDocumentosDetalle")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes _Cols.Estado into Guia_Estado for the guía keyed in _Cols and touches no other column
    ''' and none of the lines. The caller chooses the state by setting Col.Estado first.
    ''' </summary>
    Public Function DesAplicar() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Qry As New TUpdate(_Transaccion.Conexion)
            Qry.Table = "Inv_Guia_Cliente_Encabezado"
            Qry.SetValue("Guia_Estado", New TValue(_Cols.Estado))
            Qry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Qry.Execute Then
                _Transaccion.Commit()
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "DesAplicar")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns, as text, the Guia_Id of a transporter detail row that names the guía in _Cols as
    ''' Detalle_Guia_Cliente, or an empty string when no such row exists. On failure it returns the
    ''' error text instead of a guía number; the same text is stored in _MsgError.
    ''' </summary>
    Public Function ObtenerGuiaTransportista() As String
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Guia_Id", "Guia_Transportista"))
            Qry.From(New TFrom("Inv_Guia_Transportista_Detalle", "A", True))
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Detalle_Guia_Cliente"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            ' Only the first row is read. If the client guía appears on several transporter guías,
            ' the one returned depends on the order of the rows the database gives back.
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Return CStr(Qry.Data.Rows(0)("Guia_Transportista"))
                End If
            Else
                Throw New Exception(Qry.MSG_Error)
            End If
            Return ""
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError, "ObtenerGuiaTransportista")
            Return _MsgError
        End Try
    End Function

#Region " Manejo de la Tabla "

    ''' <summary>
    ''' Copies row 0 of _Data's first table into _Cols after Initialize, reading the raw column
    ''' names that ListKey selects. The aliased result of Consultar would not match these names.
    ''' Detalle is not assigned here, which is why ListKey loads it separately.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Guia_Id = .Item("Guia_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Cliente_Nombre = .Item("Cliente_Nombre")
            _Cols.Cliente_Direccion = .Item("Cliente_Direccion")
            _Cols.Cliente_Telefono = .Item("Cliente_Telefono")
            _Cols.Cliente_Ruta = .Item("Cliente_Ruta")
            _Cols.Estado = .Item("Guia_Estado")
            _Cols.Total_Cobro = .Item("Guia_Total_Cobro")
            _Cols.Total_NoCobro = .Item("Guia_Total_NoCobro")
            _Cols.Fecha_Crea = .Item("Guia_Fecha_Crea")
            _Cols.Usuario_Crea = .Item("Guia_Usuario_Crea")
            _Cols.Fecha_Modifica = .Item("Guia_Fecha_Modifica")
            _Cols.Usuario_Modifica = .Item("Guia_Usuario_Modifica")
            _Cols.Fecha_Aplica = .Item("Guia_Fecha_Aplica")
            _Cols.Usuario_Aplica = .Item("Guia_Usuario_Aplica")
            _Cols.Fecha_Imprime = .Item("Guia_Fecha_Imprime")
            _Cols.Usuario_Imprime = .Item("Guia_Usuario_Imprime")
            _Cols.Fecha_Liquida = .Item("Guia_Fecha_Liquida")
            _Cols.Usuario_Liquida = .Item("Guia_Usuario_Liquida")
            _Cols.Total_Peso_Cobro = .Item("Guia_Total_Peso_Cobro")
            _Cols.Total_Peso_NoCobro = .Item("Guia_Total_Peso_NoCobro")
            _Cols.Total_Volumen_Cobro = .Item("Guia_Total_Volumen_Cobro")
            _Cols.Total_Volumen_NoCobro = .Item("Guia_Total_Volumen_NoCobro")
        End With
    End Sub

    ''' <summary>
	''' En cada clase que herede de esta tiene que hacer un sobrecarga de esta función de forma
	''' que se adapte a la tabla que la clase representa.
	''' </summary>
	''' <returns>Retorna el valor del último consecutivo que se le asignó al campo
	''' Identity de la tabla y suma 1.
	''' Llave Primaria: Emp_Id -> Identificador de la Empresa
	''' </returns>
    Protected Overrides Function GetNext_Identity() As Long

        Dim _Qry As New TQuery(_Transaccion.Conexion)

        ' MAX is taken per Emp_Id and Suc_Id pair, so numbering starts at 1 for each pair. With no
        ' rows MAX is NULL and 1 is returned; a maximum of 41 gives 42.
        _Qry.Selected(New TMax(New TField("A", "Guia_Id"), "Maximo"))
        _Qry.From(New TFrom("Inv_Guia_Cliente_Encabezado", "A", True))
        _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
        If _Qry.Open Then
            If IsDBNull(_Qry.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Qry.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' There is no Try here, so the exception reaches Insert's catch, which rolls back.
            Throw New Exception(_Qry.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Replaces all stored lines of the guía keyed in _Cols with the rows of _Cols.Detalle,
    ''' numbering Detalle_Id 1, 2, 3 in row order. Earlier Detalle_Id values are not kept. It runs
    ''' on the caller's open transaction and leaves commit or rollback to Insert or Modify. Every
    ''' row is written whatever its Incluir value, so rows to leave out must be removed from the
    ''' table beforehand.
    ''' </summary>
    Private Function GuardaDetalle() As Boolean
        Try
            Dim _Borra As New TDelete(_Transaccion.Conexion)
            _Borra.Table = "Inv_Guia_Cliente_Detalle"
            _Borra.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Borra.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Borra.Where(New TField("Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If Not _Borra.Execute Then
                Throw New Exception(_Borra.MSG_Error)
            End If
            Dim _Actualiza As TInsert
            Dim _Fila As Integer = 0
            ' Each row is read by the names TipoDoc_Id, Caja_Id, Factura_Id, Monto, Cobro,
            ' Despacho, Fecha_Crea, Fecha_Entrega, Peso and Volumen, the layout produced by
            ' CargaDetalle and ConsultarDocumentos. A Nothing Detalle or a missing column throws,
            ' and the method returns False.
            For Each Row As DataRow In _Cols.Detalle.Rows
                _Fila += 1
                _Actualiza = New TInsert(_Transaccion.Conexion)
                _Actualiza.Table = "Inv_Guia_Cliente_Detalle"
                _Actualiza.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                _Actualiza.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                _Actualiza.Into("Guia_Id", New TValue(_Cols.Guia_Id))
                _Actualiza.Into("Detalle_Id", New TValue(_Fila))
                _Actualiza.Into("TipoDoc_Id", New TValue(Row.Item("TipoDoc_Id")))
                _Actualiza.Into("Caja_Id", New TValue(Row.Item("Caja_Id")))
                _Actualiza.Into("Factura_Id", New TValue(Row.Item("Factura_Id")))
                _Actualiza.Into("Detalle_Monto", New TValue(Row.Item("Monto")))
                _Actualiza.Into("Detalle_Cobro", New TValue(Row.Item("Cobro")))
                _Actualiza.Into("Detalle_Despacho", New TValue(Row.Item("Despacho")))
                _Actualiza.Into("Detalle_Fecha_Crea", New TValue(Row.Item("Fecha_Crea")))
                _Actualiza.Into("Detalle_Fecha_Entrega", New TValue(Row.Item("Fecha_Entrega")))
                _Actualiza.Into("Detalle_Peso", New TValue(Row.Item("Peso")))
                _Actualiza.Into("Detalle_Volumen", New TValue(Row.Item("Volumen")))
                If Not _Actualiza.Execute Then
                    Throw New Exception(_Actualiza.MSG_Error)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the stored lines of the guía keyed in _Cols into _Cols.Detalle, adding the same extra
    ''' columns ConsultarDocumentos produces so both tables share one layout. The placeholder
    ''' columns are filled afterwards: Prefactura_Id and Prefactura_Cliente by
    ''' DeterminaClientePrefactura, Tiene_Documentos by DeterminaTieneDocumentos. Incluir starts at
    ''' 1 here, while ConsultarDocumentos starts its candidates at 0. A guía with no lines is
    ''' treated as an error.
    ''' </summary>
    Public Function CargaDetalle() As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Emp_Id"))
            _Qry.Selected(New TField("A", "Suc_Id"))
            _Qry.Selected(New TField("A", "Guia_Id"))
            _Qry.Selected(New TField("A", "Detalle_Id"))
            _Qry.Selected(New TField("A", "TipoDoc_Id"))
            _Qry.Selected(New TField("A", "Caja_Id"))
            _Qry.Selected(New TField("A", "Factura_Id"))
            _Qry.Selected(New TField("A", "Detalle_Monto", "Monto"))
            _Qry.Selected(New TField("A", "Detalle_Cobro", "Cobro"))
            _Qry.Selected(New TField("A", "Detalle_Despacho", "Despacho"))
            _Qry.Selected(New TField("A", "Detalle_Fecha_Crea", "Fecha_Crea"))
            _Qry.Selected(New TField("A", "Detalle_Fecha_Entrega", "Fecha_Entrega"))
            _Qry.Selected(New TField("", "CAST('' AS VARCHAR)", "Prefactura_Cliente"))
            _Qry.Selected(New TField("", "CAST(0 AS BIT)", "Tiene_Documentos"))
            _Qry.Selected(New TField("", "CAST(1 AS BIT)", "Incluir"))
            _Qry.Selected(New TField("", "CAST(0 AS INT)", "Prefactura_Id"))
            _Qry.Selected(New TField("A", "Detalle_Peso", "Peso"))
            _Qry.Selected(New TField("A", "Detalle_Volumen", "Volumen"))
            _Qry.From(New TFrom("Inv_Guia_Cliente_Detalle", "A", True))
            _Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qry.Where(New TField("A", "Guia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Guia_Id))
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    Dim Lista As DataTable = _Qry.Data
                    ' Detalle is assigned only after both helpers succeed, so a failure leaves
                    ' _Cols.Detalle as it was before the call.
                    If Not DeterminaClientePrefactura(Lista) Then
                        Throw New Exception(_MsgError)
                    End If
                    If Not DeterminaTieneDocumentos(Lista) Then
                        Throw New Exception(_MsgError)
                    End If
                    Lista.TableName = "Detalle"
                    _Cols.Detalle = Lista
                Else
                    Throw New Exception("No hay datos.")
                End If
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "CargaDetalle")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each line, finds its Prefactura_Id by looking up the document key in both
    ''' Ticket_Encabezado and Factura_Encabezado with UNION ALL and taking the first row returned.
    ''' It then reads that prefactura's Prefactura_Cliente and writes both values into the row. A
    ''' line whose document or prefactura can't be found stops the pass with an error, and rows
    ''' handled earlier stay updated.
    ''' </summary>
    Private Function DeterminaClientePrefactura(ByRef pDatos As DataTable) As Boolean
        Try
            For Each Fila As DataRow In pDatos.Rows
                Dim _Qry_Prefactura As New TQuery(_Transaccion.Conexion)
                _Qry_Prefactura.Selected(New TField("A", "Prefactura_Id"))
                _Qry_Prefactura.From(New TFrom("Ticket_Encabezado", "A", True))
                _Qry_Prefactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                _Qry_Prefactura.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Fila("TipoDoc_id")))
                _Qry_Prefactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Id")))
                _Qry_Prefactura.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Fila("Caja_Id")))
                _Qry_Prefactura.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Fila("Factura_Id")))

                Dim _Qry_Prefactura_NC As New TQuery(_Transaccion.Conexion)
                _Qry_Prefactura_NC.Selected(New TField("A", "Prefactura_Id"))
                _Qry_Prefactura_NC.From(New TFrom("Factura_Encabezado", "A", True))
                _Qry_Prefactura_NC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                _Qry_Prefactura_NC.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Fila("TipoDoc_id")))
                _Qry_Prefactura_NC.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Id")))
                _Qry_Prefactura_NC.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Fila("Caja_Id")))
                _Qry_Prefactura_NC.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Fila("Factura_Id")))

                Dim _Union As New TUnion(_Transaccion.Conexion)
                _Union.Aplicar_Union_All = True
                _Union.AddSql(_Qry_Prefactura)
                _Union.AddSql(_Qry_Prefactura_NC)
                If _Union.Open Then
                    If _Union.RowCount > 0 Then
                        ' Only row 0 is used. If the document key matched in both tables, which
                        ' Prefactura_Id is taken depends on the order the union returns.
                        Dim _Prefactura As Long = _Union.Data.Rows(0).Item("Prefactura_Id")
                        Dim _Query_Prefactura As New TQuery(_Transaccion.Conexion)
                        _Query_Prefactura.Selected(New TField("A", "Prefactura_Id"))
                        _Query_Prefactura.Selected(New TField("A", "Prefactura_Cliente"))
                        _Query_Prefactura.From(New TFrom("PV_Prefactura_Encabezado", "A", True))
                        _Query_Prefactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Fila("Emp_Id")))
                        _Query_Prefactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Fila("Suc_Id")))
                        _Query_Prefactura.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Prefactura))
                        If _Query_Prefactura.Open Then
                            If _Query_Prefactura.RowCount > 0 Then
                                Fila("Prefactura_Id") = _Query_Prefactura.Data.Rows(0).Item("Prefactura_Id")
                                Fila("Prefactura_Cliente") = _Query_Prefactura.Data.Rows(0).Item("Prefactura_Cliente")
                            Else
                                Throw New Exception("No fue posible identificar el cliente.")
                            End If
                        Else
                            Throw New Exception(_Query_Prefactura.MSG_Error)
                        End If
                    Else
                        Throw New Exception("No fue posible identificar la prefactura.")
                    End If
                Else
                    Throw New Exception(_Union.MSG_Error)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Tiene_Documentos on each row to whether TCXCRecibo finds credit notes tied to that
    ''' document. It opens its own connection from GalvoVel.Facturacion; the local _Transaccion
    ''' hides the inherited one. It first loads the sucursal for _Cols.Emp_Id and _Cols.Suc_Id to
    ''' get its Cadena_Id, the company value passed to TCXCRecibo, so _Cols must hold the right key
    ''' before the call.
    ''' </summary>
    Private Function DeterminaTieneDocumentos(ByRef pDatos As DataTable) As Boolean
        Try
            Dim _App As WELVAVEX.AccesoDatos.GalvoVel = WELVAVEX.AccesoDatos.GalvoVel.Facturacion
            Dim _Transaccion As New TTransaction(_App.ToString, "")
            Dim _TSucursal As New TSucursal(_Transaccion.Conexion)
            With _TSucursal
                .Col.Emp_Id = Me._Cols.Emp_Id
                .Col.Suc_Id = Me._Cols.Suc_Id
                If Not .ListKey Then Throw New Exception("Error al determinar sucursal. " & .MSG_Error)
            End With
            For Each Fila As DataRow In pDatos.Rows
                Dim _Recibos As New TCXCRecibo(_Transaccion.Conexion)
                _Recibos.Col.Emp_Id = _TSucursal.Col.Cadena_Id
                _Recibos.Col.tipodoc = 1
                ' The document number is Suc-Caja-Factura from the row's own values, e.g. 5, 2 and
                ' 1001 give "5-2-1001". tipodoc is set to 1 for every row.
                _Recibos.Col.Numero = Fila("Suc_Id").ToString & "-" & Fila("Caja_Id").ToString & "-" & Fila("Factura_Id").ToString()
                If _Recibos.Obtener_Notas_Credito_Asociadas Then
                    ' Any returned row counts: zero rows gives False, and one or more gives True.
                    Fila("Tiene_Documentos") = CBool(_Recibos.Data.Tables(0).Rows.Count > 0)
                Else
                    Throw New Exception("Error al determinar recibos. " & _Recibos.MSG_Error)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps only documents found in CxC_Facturas for the sucursal's Cadena_Id and for the client
    ''' whose CxC Numero equals Param.Cliente. Each kept row's Monto is replaced by the CxC Saldo
    ''' rounded to two decimals. Documents with no CxC match are dropped. When IncluirSinSaldo is
    ''' off, rows whose rounded balance is 0 or less are dropped as well.
    ''' </summary>
    Private Function VerificaDocumentosCxC(ByRef pDatos As DataTable, ByVal pParam As ParamFilter) As Boolean
        Try
            Dim _App As WELVAVEX.AccesoDatos.GalvoVel = WELVAVEX.AccesoDatos.GalvoVel.Facturacion
            Dim _Transaccion As New TTransaction(_App.ToString, "")
            Dim _TSucursal As New TSucursal(_Transaccion.Conexion)
            With _TSucursal
                .Col.Emp_Id = Me._Cols.Emp_Id
                .Col.Suc_Id = Me._Cols.Suc_Id
                If Not .ListKey Then Throw New Exception("Error al determinar sucursal. " & .MSG_Error)
            End With
            Dim _Tmp As DataTable = pDatos.Clone
            For Each Fila As DataRow In pDatos.Rows
                Dim _Numero As String = Fila("Suc_Id").ToString & "-" & Fila("Caja_Id").ToString & "-" & Fila("Factura_Id").ToString
                Dim _Qry_Facturas_CXC As New TQuery(_Transaccion.Conexion)
                _Qry_Facturas_CXC.Selected(New TField("F", "Saldo"))
                _Qry_Facturas_CXC.From(New TFrom("CxC_Facturas", "F", True))
                _Qry_Facturas_CXC.From(New TFrom("CxC_Clientes", "C", True))
                _Qry_Facturas_CXC.Where(New TField("F", "Empresa"), OperadoresFiltros.Igual, New TField("C", "Empresa"))
                _Qry_Facturas_CXC.Where(New TField("F", "Cliente"), OperadoresFiltros.Igual, New TField("C", "ID"))
                _Qry_Facturas_CXC.Where(New TField("F", "Empresa"), OperadoresFiltros.Igual, New TValue(_TSucursal.Col.Cadena_Id))
                _Qry_Facturas_CXC.Where(New TField("F", "Numero"), OperadoresFiltros.Igual, New TValue(_Numero))
                _Qry_Facturas_CXC.Where(New TField("C", "Numero"), OperadoresFiltros.Igual, New TValue(pParam.Cliente.ToString))
                If _Qry_Facturas_CXC.Open Then
                    If _Qry_Facturas_CXC.RowCount > 0 Then
                        ' Example: a Saldo of 150.456 becomes 150.46 in Monto. The zero test below
                        ' uses this rounded figure, so a Saldo of 0.004 rounds to 0 and is dropped
                        ' when IncluirSinSaldo is off.
                        Fila("Monto") = Math.Round(_Qry_Facturas_CXC.Data.Rows(0).Item("Saldo"), 2)
                        If pParam.IncluirSinSaldo Then
                            _Tmp.ImportRow(Fila)
                        Else
                            If Fila("Monto") > 0 Then
                                _Tmp.ImportRow(Fila)
                            End If
                        End If
                    End If
                Else
                    Throw New Exception(_Qry_Facturas_CXC.MSG_Error)
                End If
            Next
            ' pDatos is ByRef, so the caller's variable now points to a copy of the filtered table
            ' rather than the table it passed in. Rows that were not imported no longer appear
            ' there.
            pDatos = Nothing
            pDatos = _Tmp.Copy
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills Peso and Volumen of each row from the despacho of the pedido linked to the row's
    ''' Prefactura_Id, under _Cols.Emp_Id and _Cols.Suc_Id. Only the first matching despacho is
    ''' used. A row whose prefactura has no despacho fails the whole call, so every row reaching
    ''' here needs a valid Prefactura_Id.
    ''' </summary>
    Private Function DeterminaPesoVolumen(ByRef pDatos As DataTable) As Boolean
        Try
            For Each Fila As DataRow In pDatos.Rows
                Dim _Qry_Prefactura As New TQuery(_Transaccion.Conexion)
                _Qry_Prefactura.Selected(New TField("B", "Desp_Peso", "Peso"))
                _Qry_Prefactura.Selected(New TField("B", "Desp_Volumen", "Volumen"))
                _Qry_Prefactura.From(New TFrom("Pedido_Encabezado", "A", True))
                _Qry_Prefactura.From(New TFrom("Inv_Despacho_Encabezado", "B", True))
                _Qry_Prefactura.From(New TFrom("PV_Prefactura_Encabezado", "C", True))
                _Qry_Prefactura.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Qry_Prefactura.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                _Qry_Prefactura.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))
                _Qry_Prefactura.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                _Qry_Prefactura.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                ' The pedido is tied to the prefactura through Pedido_Prefactura, and the despacho
                ' to the pedido through Pedido_Id.
                _Qry_Prefactura.Where(New TField("C", "Prefactura_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Prefactura"))
                _Qry_Prefactura.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Qry_Prefactura.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Qry_Prefactura.Where(New TField("C", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(Fila("Prefactura_Id")))
                If _Qry_Prefactura.Open Then
                    If _Qry_Prefactura.RowCount > 0 Then
                        Fila("Peso") = _Qry_Prefactura.Data.Rows(0).Item("Peso")
                        Fila("Volumen") = _Qry_Prefactura.Data.Rows(0).Item("Volumen")
                    Else
                        Throw New Exception("No fue posible determinar el peso y volumen de los documentos.")
                    End If
                Else
                    Throw New Exception(_Qry_Prefactura.MSG_Error)
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
