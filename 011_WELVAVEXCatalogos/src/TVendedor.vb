' Reads and writes rows of the Vendedor table through the query builder types, always using the
' connection taken from the inherited _Transaccion. _Cols is the shared working record: callers
' fill its key fields before Insert, Modify, Remove or any ListKey variant, and the ListKey
' variants refill it from the first returned row through Record_Load. The list methods either
' leave their result table in the inherited _Data, with _Eof marking an empty set and _Cols reset,
' or return a List(Of TRegVendedor) built from the rows. Failures surface as a False or Nothing
' result plus _MsgError and Save_Msg rather than as exceptions, except in GetNext_Identity.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlTypes
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Imports WELVAVEX.BITACORASQL
''' <summary>
''' Catalog manager for sellers; each call builds a fresh query object, so no SQL state carries over
''' between calls, only _Cols, _Data, _Eof and _MsgError.
''' </summary>
Public Class TVendedor
    Inherits TManagerTable
    ''' <summary>
    ''' Counter key passed to TCadena.Contador_Cadena_Sig in Insert to draw the next per-chain
    ''' seller number.
    ''' </summary>
    Public Const VendedorLlave As String = "VENDEDOR"
    Public Const VendedorLlaveCXC As String = "CXC_AGENTES"

    ''' <summary>
    ''' Passes the connection wrapper to the base constructor; nothing else is set up here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Working record shared by every method: Emp_Id, Vendedor_Id and Cadena_Id are read from it to
    ''' build filters, and the ListKey variants overwrite it with the loaded row.
    ''' </summary>
    Private _Cols As New TRegVendedor
    ''' <summary>
    ''' Callers set the key fields on this record before calling the methods that filter on them;
    ''' assigning a new record replaces the one later queries read.
    ''' </summary>
    Public Property Col() As TRegVendedor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegVendedor)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Audit log collector, used by Remove to record the delete statement after it has run.
    ''' </summary>
    Private _Bitacora As New TBitacoraSQL
    ''' <summary>
    ''' Adds a seller with a generated Vendedor_Id. The order matters: general parameters are loaded
    ''' first so the financial-interface flag can block the insert, then the per-chain counter is
    ''' drawn, and only then is the full column list set and executed. Any failure, including the
    ''' blocked case, returns False with _MsgError set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            'Si estoy manejando Mantenimientos Basicos Financiero No Debe dejarle Agregar
            Dim Param As New TParametrosGeneral(_Transaccion.Conexion)
            Param.Load()
            Dim Tabla As New TInsert(_Transaccion.Conexion)
            Tabla.Table = "Vendedor"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ' The exception thrown here is caught by the Catch at the end of this method, so the
            ' caller only sees False and the message text, never the exception.
            If Param.Param.Mantenimientos_Basicos_FAS Then
                Throw New Exception("No se pueden agregar Vendedores cuando el mantenimiento proviene de interfaz financiera")
            End If
            Dim Cat As New TCadena(_Transaccion.Conexion)
            ' Next counter value for this company, chain and the VENDEDOR key; a value of zero or
            ' less is treated as a failure below.
            _Cols.Vendedor_Id = Cat.Contador_Cadena_Sig(_Cols.Emp_Id, _Cols.Cadena_Id, VendedorLlave)
            If _Cols.Vendedor_Id > 0 Then
                ' Encodes the chain in the id as Cadena_Id times 10,000,000 plus the counter.
                ' Example: Cadena_Id 3 and counter 45 give 30000045; with Cadena_Id 0 the id is
                ' just the counter. Ids from different chains stay apart only while counters stay
                ' below 10,000,000.
                _Cols.Vendedor_Id += _Cols.Cadena_Id * 10000000
            Else
                Throw New Exception("Problemas al obtener el consecutivo del vendedor")
            End If

            Tabla.Into("Vendedor_Id", New TValue(_Cols.Vendedor_Id))
            Tabla.Into("Vendedor_Nombre", New TValue(_Cols.Nombre))
            Tabla.Into("Vendedor_Apellido1", New TValue(_Cols.Apellido1))
            Tabla.Into("Vendedor_Apellido2", New TValue(_Cols.Apellido2))
            Tabla.Into("Vendedor_Nombre_Completo", New TValue(_Cols.Nombre_Completo))
            Tabla.Into("Vendedor_Activo", New TValue(_Cols.Activo))
            ' The update timestamp comes from the application clock (Now), not from the database
            ' server.
            Tabla.Into("Vendedor_Fec_Actualizacion", New TValue(Now))
            Tabla.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Tabla.Into("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            ' A failed Execute is reported without throwing; the builder's own message is logged
            ' under "Insert" and copied to _MsgError.
            If Tabla.Execute Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Insert")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from the parameter load, the counter, the flag check or the builder end
            ' here, logged with ex.Source as the location.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates every editable column of the rows matching Emp_Id and Vendedor_Id from _Cols; both
    ''' key fields must already be set, for example by ListKey. The key columns are never changed,
    ''' so moving a seller to another chain updates Cadena_Id but leaves the chain number encoded in
    ''' Vendedor_Id as it was.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Tabla As New TUpdate(_Transaccion.Conexion)
            Tabla.Table = "Vendedor"
            Tabla.SetValue("Vendedor_Nombre", New TValue(_Cols.Nombre))
            Tabla.SetValue("Vendedor_Apellido1", New TValue(_Cols.Apellido1))
            Tabla.SetValue("Vendedor_Apellido2", New TValue(_Cols.Apellido2))
            Tabla.SetValue("Vendedor_Nombre_Completo", New TValue(_Cols.Nombre_Completo))
            Tabla.SetValue("Vendedor_Activo", New TValue(_Cols.Activo))
            Tabla.SetValue("Vendedor_Fec_Actualizacion", New TValue(Now))
            Tabla.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Tabla.SetValue("Codigo_Interfaz", New TValue(_Cols.Codigo_Interfaz))
            ' Both conditions go into the WHERE, so only rows matching the company and the seller
            ' id are updated.
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))

            If Tabla.Execute Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Modify")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows matching Emp_Id and Vendedor_Id, then records the executed SQL in the audit
    ''' log inside its own BeginTransaction/Commit pair. Returns False only when the delete itself
    ''' fails; a log failure still yields True but leaves its message in _MsgError.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Concepto is set from the runtime type name, so a derived class logs under its own
            ' name.
            _Bitacora.Concepto = Me.GetType.Name
            Dim Tabla As New TDelete(_Transaccion.Conexion)
            Tabla.Table = "Vendedor"
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
            If Tabla.Execute Then
                ' Logs the SQL text the delete builder generated, tagged with the company id; the
                ' three zeros and the empty string fill the remaining Add arguments.
                _Bitacora.Add("Vendedor", Tabla.SQL, _Cols.Emp_Id, 0, 0, 0, "")
                'Guardando Bitacora
                Try
                    _Transaccion.BeginTransaction()
                    ' A False from Guardar is turned into an exception so that the rollback in the
                    ' Catch below handles it.
                    If Not _Bitacora.Guardar() Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If

                    _Transaccion.Commit()
                Catch ex As Exception
                    ' Only the log write is undone; the delete stands, so this goes on.
                    _Transaccion.RollBack()
                    Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                End Try

                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Remove")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one seller by Emp_Id and Vendedor_Id into _Cols. It selects the raw column names
    ''' Record_Load expects; on no match it sets _Eof, resets _Cols and returns False with "No hay
    ''' datos", so a False means either not found or a query error, told apart only by _MsgError.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido1"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido2"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo"))
            Tabla.Selected(New TField("A", "Vendedor_Activo"))
            Tabla.Selected(New TField("A", "Cadena_Id"))
            Tabla.Selected(New TField("A", "Codigo_Interfaz"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), so the query table must be in _Data
                    ' before it runs.
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    ' The not-found path resets _Cols, so the key values the caller set are no
                    ' longer in it after this return.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

  


    ''' <summary>
    ''' Same single-row load as ListKey with an extra Cadena_Id filter, so a seller id paired with a
    ''' different chain in _Cols is reported as not found.
    ''' </summary>
    Public Function ListKey_x_Cadena() As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido1"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido2"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo"))
            Tabla.Selected(New TField("A", "Vendedor_Activo"))
            Tabla.Selected(New TField("A", "Cadena_Id"))
            Tabla.Selected(New TField("A", "Codigo_Interfaz"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            Tabla.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Single-row load that also requires Vendedor_Activo to be True; an existing but inactive
    ''' seller takes the "No hay datos" path and leaves _Cols reset.
    ''' </summary>
    Public Function ListKeyActivo() As Boolean
        Try

            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido1"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido2"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo"))
            Tabla.Selected(New TField("A", "Vendedor_Activo"))
            Tabla.Selected(New TField("A", "Cadena_Id"))
            Tabla.Selected(New TField("A", "Codigo_Interfaz"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
            Tabla.Where(New TField("Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(True))
            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKeyActivo")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function




    ''' <summary>
    ''' Loads one active seller only if it is linked to branch pSuc_Id. Vendedor and
    ''' Vendedor_x_Sucursal are listed as two FROM sources and joined by the equality conditions on
    ''' Emp_Id and Vendedor_Id, so a seller without a row for that branch gives no match.
    ''' </summary>
    Public Function ListKey_X_Sucursal(pSuc_Id As Integer) As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido1"))
            Tabla.Selected(New TField("A", "Vendedor_Apellido2"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo"))
            Tabla.Selected(New TField("A", "Vendedor_Activo"))
            Tabla.Selected(New TField("A", "Cadena_Id"))
            Tabla.Selected(New TField("A", "Codigo_Interfaz"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.From(New TFrom("Vendedor_x_Sucursal", "VS", True))
            ' Qualified with alias A because both sources carry Emp_Id and Vendedor_Id columns.
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Vendedor_Id))
            Tabla.Where(New TField("VS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("VS", "Emp_Id"))
            Tabla.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("VS", "Vendedor_Id"))
            ' The active flag is compared to the number 1 here, where the other methods pass True.
            Tabla.Where(New TField("A", "Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Tabla.Open Then
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey_x_Sucursal")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Browse query for pick lists: returns Id, Nombre and the chain name for one company, filtered
    ''' by Param.TipoFiltro and sorted by full name. The result stays in _Data; unlike ListKey it
    ''' returns True even with zero rows, signalling emptiness through _Eof, and it resets _Cols
    ''' because the aliased columns are not the ones Record_Load reads.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Left join, so sellers whose Cadena_Id has no Cadena row are still listed.
            Dim FromCadena As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            FromCadena.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            FromCadena.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Vendedor_Id", "Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
            ' ISNULL on the joined name turns those unmatched chains into "Sin Definir".
            Tabla.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.From(FromCadena)
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' The name filter uses Parecido on a value set built from Param.Nombre; the Cadena
            ' case adds the chain id on top of the same name filter, and any other TipoFiltro
            ' lists the whole company.
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cadena Then
                Tabla.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                Tabla.Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Tabla.OrdenBy(New TField("A", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)
            If Tabla.Open Then
                ' _Eof is True for zero rows, but the method still returns True because an empty
                ' result is a valid answer here.
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "List")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same query as List plus Codigo_Interfaz, but mapped into new TRegVendedor objects instead of
    ''' being kept in _Data. Returns an empty list when nothing matches and Nothing when the query
    ''' fails, so callers must check for Nothing before iterating.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegVendedor)
        Try
            Dim ListaNew As New List(Of TRegVendedor)
            Dim FromCadena As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            FromCadena.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            FromCadena.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Vendedor_Id", "Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
            Tabla.Selected(New TIsNull(New TField("B", "Cadena_Nombre"), New TValue("Sin Definir"), "Cadena"))
            Tabla.Selected(New TField("A", "Codigo_Interfaz", "Codigo_Interfaz"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.From(FromCadena)
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Cadena Then
                Tabla.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                Tabla.Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Tabla.OrdenBy(New TField("A", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)
            If Tabla.Open Then
                ' Each row becomes a record with only Vendedor_Id, Nombre_Completo, Cadena_Nombre
                ' and Codigo_Interfaz set; its other fields keep whatever the TRegVendedor
                ' constructor gives them.
                ListaNew = (From P In Tabla.Data.Rows
                            Select New TRegVendedor With {.Vendedor_Id = P("Id"),
                                                          .Nombre_Completo = P("Nombre"),
                                                          .Cadena_Nombre = P("Cadena"),
                                                          .Codigo_Interfaz = P("Codigo_Interfaz")
                                                         }).ToList
                Return ListaNew
            Else
                ' Thrown only to reach the Catch, which logs the message and returns Nothing.
                Throw New Exception(Tabla.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists sellers whose Cadena_Id is in the Param.Cadenas set, ordered by chain name and then
    ''' seller name, leaving the table in _Data with _Eof set when it is empty.
    ''' </summary>
    Public Function Lista_x_Cadenas(ByVal Param As ParamFilter) As Boolean
        Try
            Dim FromCadena As New TJoin(TTipoJoin.Left, "Cadena", "B", True)
            FromCadena.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            FromCadena.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TField("A", "Cadena_Id"))
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Vendedor_Id", "Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
            ' The chain id is read from the joined Cadena row, so it is null for a seller whose
            ' chain has no Cadena record.
            Tabla.Selected(New TField("B", "Cadena_Id", "Cadena_Id"))
            Tabla.Selected(New TField("B", "Cadena_Nombre", "Cadena_Nombre"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.From(FromCadena)
            Tabla.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A membership test against Param.Cadenas; no name or id filter is applied here,
            ' whatever TipoFiltro holds.
            Tabla.Where(New TField("A", "Cadena_ID"), OperadoresFiltros.En, New TConjunto(Param.Cadenas))
            Tabla.OrdenBy("B", "Cadena_Nombre", TipoOrden.Ascendente)
            Tabla.OrdenBy("A", "Vendedor_Nombre_Completo", TipoOrden.Ascendente)
          
            If Tabla.Open Then
                ' Returns True on zero rows as well; only _Eof shows that nothing matched.
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Lista_x_Cadenas")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the active sellers of a company as a list with only Vendedor_Id and Nombre filled.
    ''' An optional chain filter comes first, then a name or id filter chosen by TipoFiltro; no
    ''' match gives an empty list and a failed query gives Nothing.
    ''' </summary>
    Public Function ListaActivos(Param As ParamFilter) As List(Of TRegVendedor)
        Try
            Dim ListaNew As New List(Of TRegVendedor)
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("A", "Vendedor_Id", "Id"))
            Tabla.Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
            Tabla.From(New TFrom("Vendedor", "A", True))
            Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Tabla.Where(New TField("Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(True))
            ' The chain filter is skipped when Param.Cadena equals Nothing, that is, the default
            ' value of its type.
            If Param.Cadena <> Nothing Then
                Tabla.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            End If
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Tabla.OrdenBy(New TField("A", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)

            If Tabla.Open Then
                ' Vendedor_Nombre_Completo arrives under the Nombre alias and is stored in the
                ' Nombre field, not in Nombre_Completo.
                ListaNew = (From P In Tabla.Data.Rows
                            Select New TRegVendedor With {.Vendedor_Id = P("Id"),
                                                          .Nombre = P("Nombre")
                                                         }).ToList
                Return ListaNew
            Else
                Throw New Exception(Tabla.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Active sellers with their chain id and name. Cadena is joined by a plain FROM plus equality
    ''' conditions, so unlike the left join in List, a seller without a matching Cadena row is left
    ''' out. Optional chain and name or id filters work as in ListaActivos, and the result stays in
    ''' _Data.
    ''' </summary>
    Public Function ListActivosxCadena(Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            With Tabla
                .Selected(New TField("B", "Cadena_Id", "Cadena_Id"))
                .Selected(New TField("B", "Cadena_Nombre", "Cadena_Nombre"))
                .Selected(New TField("A", "Vendedor_Id", "Id"))
                .Selected(New TField("A", "Vendedor_Nombre_Completo", "Nombre"))
                .From(New TFrom("Vendedor", "A", True))
                .From(New TFrom("Cadena", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(True))
                ' These two equality conditions are what join Vendedor to Cadena; removing either
                ' one would pair sellers with unrelated chains.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TField("B", "Cadena_Id"))
                If Param.Cadena <> Nothing Then
                    .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
                End If
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("A", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)
            End With
            If Tabla.Open Then
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListActivosxCadena")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Active sellers linked to Param.Sucursal through Vendedor_x_Sucursal, with the result left in
    ''' _Data. TipoFiltro selects a name, id or chain filter; the chain branch is keyed by
    ''' TParam.Cadenas but compares against the single Param.Cadena value.
    ''' </summary>
    Public Function List_VendedorActivoxSucursal(Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("V", "Vendedor_Id", "ID"))
            Tabla.Selected(New TField("V", "Vendedor_Nombre_Completo", "Nombre"))
            Tabla.From(New TFrom("Vendedor", "V", True))
            Tabla.From(New TFrom("Vendedor_x_Sucursal", "VS", True))
            Tabla.Where(New TField("V", "Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(True))
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Tabla.Where(New TField("Vs", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' The join to Vendedor_x_Sucursal rests on these two conditions; a seller appears once
            ' for each matching branch row.
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TField("VS", "Emp_Id"))
            Tabla.Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("VS", "Vendedor_Id"))
            If Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("V", "Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Cadenas Then
                Tabla.Where(New TField("V", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(Param.Cadena))
            End If
            Tabla.OrdenBy(New TField("V", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)

            If Tabla.Open Then
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "List_VendedorActivoxSucursal")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overload that takes the ids directly and returns a list. It applies no active filter and no
    ''' ORDER BY, so row order is whatever the database returns; Nothing signals a failed query.
    ''' </summary>
    Public Function ListVendedorxSucursal(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegVendedor)
        Dim Lista As New List(Of TRegVendedor)
        Try

            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("V", "Vendedor_Id", "ID"))
            Tabla.Selected(New TField("V", "Vendedor_Nombre_Completo", "Nombre"))
            Tabla.From(New TFrom("Vendedor", "V", True))
            Tabla.From(New TFrom("Vendedor_x_Sucursal", "VS", True))
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Tabla.Where(New TField("Vs", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TField("VS", "Emp_Id"))
            Tabla.Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("VS", "Vendedor_Id"))
            If Tabla.Open Then
                Lista = (From P In Tabla.Data.Rows
                            Select New TRegVendedor With {.Vendedor_Id = P("ID"),
                                                          .Nombre = P("Nombre")
                                                      }).ToList
                Return Lista
            Else
                Throw New Exception(Tabla.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Overload that leaves its result in _Data. The search text always applies, to a concatenation
    ''' of the id converted to text and the full name, so one input can match either; the active
    ''' filter is added only when TipoFiltro is TParam.Activo.
    ''' </summary>
    Public Function ListVendedorxSucursal(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Tabla As New TQuery(_Transaccion.Conexion)
            Tabla.Selected(New TField("V", "Vendedor_Id", "ID"))
            Tabla.Selected(New TField("V", "Vendedor_Nombre_Completo", "Nombre"))
            Tabla.From(New TFrom("Vendedor", "V", True))
            Tabla.From(New TFrom("Vendedor_x_Sucursal", "VS", True))
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Tabla.Where(New TField("Vs", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Tabla.Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TField("VS", "Emp_Id"))
            Tabla.Where(New TField("V", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("VS", "Vendedor_Id"))
            ' The expression goes in as raw field text, so it names the V alias inline. For id
            ' 30000045 and name ANA the compared text is 30000045ANA.
            Tabla.Where(New TField("convert(varchar,V.Vendedor_Id) + V.Vendedor_Nombre_Completo"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            If Param.TipoFiltro = TParam.Activo Then
                Tabla.Where(New TField("V", "Vendedor_Activo"), OperadoresFiltros.Igual, New TValue(Param.Activo))
            End If
            Tabla.OrdenBy(New TField("V", "Vendedor_Nombre_Completo"), TipoOrden.Ascendente)
            If Tabla.Open Then
                _Eof = (Tabla.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListVendedorxSucursal")
                _MsgError = Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols after resetting it; its callers are the ListKey
    ''' variants, whose SELECT lists supply these exact column names. Name columns that are DBNull
    ''' become empty strings and a null Activo becomes False, while Emp_Id, Vendedor_Id, Cadena_Id
    ''' and Codigo_Interfaz are assigned without that check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Vendedor_Id = .Item("Vendedor_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Vendedor_Nombre")), .Item("Vendedor_Nombre"), "")
            _Cols.Apellido1 = IIf(Not IsDBNull(.Item("Vendedor_Apellido1")), .Item("Vendedor_Apellido1"), "")
            _Cols.Apellido2 = IIf(Not IsDBNull(.Item("Vendedor_Apellido2")), .Item("Vendedor_Apellido2"), "")
            _Cols.Nombre_Completo = IIf(Not IsDBNull(.Item("Vendedor_Nombre_Completo")), .Item("Vendedor_Nombre_Completo"), "")
            _Cols.Activo = IIf(Not IsDBNull(.Item("Vendedor_Activo")), .Item("Vendedor_Activo"), False)
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Codigo_Interfaz = .Item("Codigo_Interfaz")
        End With
    End Sub
    ''' <summary>
    ''' Returns one more than the highest Vendedor_ID for the company, or 1 when the company has no
    ''' sellers and MAX yields null. Example: a maximum of 30000045 gives 30000046. Unlike the other
    ''' methods it throws on a failed query instead of setting _MsgError.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim sql As New TQuery(_Transaccion.Conexion)
        sql.Selected(New TMax(New TField("A", "Vendedor_ID"), "Maximo"))
        sql.From(New TFrom("Vendedor", "A", True))
        sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If sql.Open() Then
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(sql.MSG_Error)
        End If
    End Function

End Class
