' Reads and writes rows of the Seg_Menu_Opciones_x_Usuario_Temporal table through the query
' builders of WELVAVEX.AccesoDatos, on top of the TManagerTable base. One record buffer, _Cols,
' carries values both ways. Callers fill it before Insert, Remove, ListKey or List, which turn its
' fields into column values or equality filters, and ListKey copies the first found row back into
' it through Record_Load. Modify instead finds a row by Consecutivo and stamps the authorization
' and update times from the current clock, while Lista joins the module, menu, option and user
' tables to return a typed list of requests whose state is "PE". Each of the six data methods
' reports failure by returning False or Nothing and leaving the error text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.Seguridad
Public Class TSegMenuOpcionesXUsuaroTemporal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The single record buffer shared by every method. It is created with the instance, so Col
    ''' only becomes Nothing if a caller assigns Nothing.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal
    ''' <summary>
    ''' Hands the connection to TManagerTable. The methods below build their commands on
    ''' Me._Transaccion.Conexion, which they take from the base class.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Returns the live buffer, not a copy, so changes a caller makes to Col's fields are what the
    ''' next Insert, Remove, ListKey or List uses. Assigning a new record replaces the buffer for
    ''' all later calls.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes one row from twelve fields of _Cols. Consecutivo is not among them, so Insert neither
    ''' needs it nor sets it, and every other field must be filled through Col before calling.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim ySql As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            ySql.Table = "Seg_Menu_Opciones_x_Usuario_Temporal"
            ySql.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            ySql.Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            ySql.Into("Opcion_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Id))
            ySql.Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            ySql.Into("Opcion_Fec_Solicita", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Solicita))
            ySql.Into("Usuario_Autoriza", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Autoriza))
            ySql.Into("Opcion_Fec_Autoriza", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Autoriza))
            ySql.Into("Opcion_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Estado))
            ySql.Into("Opcion_Fec_Actualiza", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Actualiza))
            ySql.Into("Opcion_Documento_Llave", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Llave))
            ySql.Into("Opcion_Documento_Referencia", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Referencia))
            ySql.Into("Opcion_Documento_Validar", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Validar))
            ' When the command fails, the builder's error text is logged under the method name and
            ' kept in _MsgError, so callers can read the reason after getting False.
            If ySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "Insert")
                _MsgError = ySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' The exception path records the same way but passes ex.Source where the method name
            ' would otherwise go.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Updates only the row whose Consecutivo equals _Cols.Consecutivo, changing just the
    ''' authorizing user, the state and the two timestamps; the other fields in _Cols are ignored.
    ''' Record_Load does not copy Consecutivo, so after ListKey a caller must still set it, for
    ''' example from an entry returned by Lista.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim ySql As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            ySql.Table = "Seg_Menu_Opciones_x_Usuario_Temporal"
            ySql.SetValue("Usuario_Autoriza", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Autoriza))
            ' Both timestamps come from Now, the local clock of the machine running this code,
            ' read by two separate calls, so the two stored values can differ by the time between
            ' the calls.
            ySql.SetValue("Opcion_Fec_Autoriza", New WELVAVEX.AccesoDatos.TValue(Now))
            ySql.SetValue("Opcion_Estado", New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Estado))
            ySql.SetValue("Opcion_Fec_Actualiza", New WELVAVEX.AccesoDatos.TValue(Now))
            ' Consecutivo is the only filter, so the other fields in _Cols have no effect on which
            ' row is chosen.
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Consecutivo))
            If ySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "Modify")
                _MsgError = ySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes by equality on all twelve stored columns, not on Consecutivo, so every field in
    ''' _Cols must hold the row's exact values, including the three dates down to their stored
    ''' precision. A single differing field means the row is not matched. Loading the row first with
    ''' ListKey fills these fields from the table.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim ySql As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            ySql.Table = "Seg_Menu_Opciones_x_Usuario_Temporal"
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Fec_Solicita"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Solicita))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Usuario_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Fec_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Estado))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Fec_Actualiza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Actualiza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Documento_Llave"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Llave))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Documento_Referencia"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Referencia))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("Opcion_Documento_Validar"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Validar))
            If ySql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "Remove")
                _MsgError = ySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches with the same twelve equality filters as Remove and, when anything is found, loads
    ''' the first returned row into _Cols so the caller reads the result through Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim ySql As New TQuery(Me._Transaccion.Conexion)
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Solicita"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Autoriza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Autoriza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Actualiza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Llave"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Referencia"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Validar"))
            ySql.From(New TFrom("Seg_Menu_Opciones_x_Usuario_Temporal", "A", True))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Solicita"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Solicita))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Estado))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Actualiza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Actualiza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Llave"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Llave))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Referencia"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Referencia))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Validar"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Validar))
            ' Open tells whether the query ran at all. RowCount then separates an empty result,
            ' which ListKey treats as a failure, from a found one.
            If ySql.Open Then
                If ySql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added so that the result sits at Tables(0),
                    ' which is where Record_Load reads it.
                    Clear()
                    _Data.Tables.Add(ySql.Data)
                    ' If Record_Load throws, for example on a null column, the Catch returns False
                    ' even though _Data already holds the result.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' _Cols is reset when nothing is found, so the filter values the caller set
                    ' are gone after the call.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "ListKey")
                _MsgError = ySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filtered query as ListKey but only stores the result in _Data. It does not
    ''' fill _Cols from it, and it returns True even for zero rows, signalling emptiness through
    ''' _Eof instead.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim ySql As New TQuery(Me._Transaccion.Conexion)
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Solicita"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Autoriza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Autoriza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Actualiza"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Llave"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Referencia"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Validar"))
            ySql.From(New TFrom("Seg_Menu_Opciones_x_Usuario_Temporal", "A", True))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Solicita"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Solicita))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Autoriza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Autoriza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Estado))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Actualiza"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Fec_Actualiza))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Llave"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Llave))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Referencia"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Referencia))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Validar"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Opcion_Documento_Validar))
            If ySql.Open Then
                ' _Eof is True exactly when no row came back. For example, RowCount 0 gives True
                ' and RowCount 3 gives False.
                _Eof = (ySql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(ySql.Data)
                _MsgError = ""
                ' The buffer is reset after a successful query too, so the caller's filter values
                ' do not survive the call.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "List")
                _MsgError = ySql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds typed records for display by joining each request to its module, menu, option and
    ''' user rows, so each record carries the names as well as the ids. It reads none of _Cols. It
    ''' returns Nothing on any failure and an empty list when nothing matches.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegSegMenuOpcionesXUsuarioTemporal)
        Dim listaResultado As New List(Of TRegSegMenuOpcionesXUsuarioTemporal)
        Try

            ' LEFT joins keep every request row even when the referenced module, menu, option or
            ' user row is absent. The joined name columns are then null.
            Dim yJoin As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "[Seg_Modulo]", "B", True)
            yJoin.Where(New WELVAVEX.AccesoDatos.TField("B", "Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"))
            Dim yJoin2 As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "[Seg_Menu]", "C", True)
            ' Menus are matched on module and menu id together, and options on all three ids, so a
            ' menu or option id alone is not enough to find the joined row.
            yJoin2.Where(New WELVAVEX.AccesoDatos.TField("C", "Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"))
            yJoin2.Where(New WELVAVEX.AccesoDatos.TField("C", "Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"))

            Dim yJoin3 As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "[Seg_Menu_Opciones]", "D", True)
            yJoin3.Where(New WELVAVEX.AccesoDatos.TField("D", "Modulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id"))
            yJoin3.Where(New WELVAVEX.AccesoDatos.TField("D", "Menu_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Menu_Id"))
            yJoin3.Where(New WELVAVEX.AccesoDatos.TField("D", "Opcion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id"))


            Dim yJoin4 As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "[Seg_Usuario]", "E", True)
            yJoin4.Where(New WELVAVEX.AccesoDatos.TField("E", "Usuario_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))

            Dim ySql As New TQuery(Me._Transaccion.Conexion)
            ' Each column is given an alias equal to its own name, which is the key the loop below
            ' uses to read each DataRow.
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo", "Consecutivo"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado", "Opcion_Estado"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Modulo_Id", "Modulo_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("B", "Modulo_Nombre", "Modulo_Nombre"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Fec_Solicita", "Opcion_Fec_Solicita"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Menu_Id", "Menu_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("C", "Menu_Nombre", "Menu_Nombre"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Id", "Opcion_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("D", "Opcion_Nombre", "Opcion_Nombre"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id", "Usuario_Id"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("E", "Usuario_Nombre", "Usuario_Nombre"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Llave", "Opcion_Documento_Llave"))
            ySql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Documento_Referencia", "Opcion_Documento_Referencia"))
            ySql.From(New TFrom("Seg_menu_Opciones_x_Usuario_Temporal", "A", True))
            ySql.From(yJoin)
            ySql.From(yJoin2)
            ySql.From(yJoin3)
            ySql.From(yJoin4)
            ' This filter compares Consecutivo with itself, so it excludes no row that has a
            ' Consecutivo. The state filter below is what narrows the set to rows with
            ' Opcion_Estado "PE".
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
            ySql.Where(New WELVAVEX.AccesoDatos.TField("A", "Opcion_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("PE"))
            ' The highest Consecutivo comes first, so the entries come back in an order such as
            ' 42, 41, 37.
            ySql.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"), WELVAVEX.AccesoDatos.TipoOrden.Descendente)
            If ySql.Open Then
                For Each y As DataRow In ySql.Data.Rows

                    Dim MySegMenuOpcionesXUsuarioTemporal As New WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal

                    ' Rows with a null Usuario_Id are skipped rather than added, so the list can
                    ' be shorter than the query result.
                    If IsDBNull(y.Item("Usuario_Id")) Then
                    Else
                        ' CInt, CStr and CDate throw on DBNull. The names, which a LEFT join can
                        ' leave null, are read with ToString and become empty. If any other column
                        ' is null, the whole call ends in the Catch and returns Nothing.
                        MySegMenuOpcionesXUsuarioTemporal.Consecutivo = CInt(y.Item("Consecutivo"))
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Estado = CStr(y.Item("Opcion_Estado"))
                        MySegMenuOpcionesXUsuarioTemporal.Modulo_Id = CInt(y.Item("Modulo_Id"))
                        MySegMenuOpcionesXUsuarioTemporal.Modulo_Nombre = y.Item("Modulo_Nombre").ToString()
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Fec_Solicita = CDate(y.Item("Opcion_Fec_Solicita"))
                        MySegMenuOpcionesXUsuarioTemporal.Menu_Id = CInt(y.Item("Menu_Id"))
                        MySegMenuOpcionesXUsuarioTemporal.Menu_Nombre = y.Item("Menu_Nombre").ToString()
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Id = CInt(y.Item("Opcion_Id"))
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Nombre = y.Item("Opcion_Nombre").ToString()
                        MySegMenuOpcionesXUsuarioTemporal.Usuario_Id = CInt(y.Item("Usuario_Id"))
                        MySegMenuOpcionesXUsuarioTemporal.Usuario_Nombre = y.Item("Usuario_Nombre").ToString()
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Documento_Llave = CStr(y.Item("Opcion_Documento_Llave"))
                        MySegMenuOpcionesXUsuarioTemporal.Opcion_Documento_Referencia = CStr(y.Item("Opcion_Documento_Referencia"))
                        listaResultado.Add(MySegMenuOpcionesXUsuarioTemporal)

                    End If

                Next
            Else
                ' The failure is logged under the label "List", the same label the List method
                ' uses.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ySql.MSG_Error, "List")
                _MsgError = ySql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            ' Unlike the other methods, this Catch only sets _MsgError and does not log through
            ' Save_Msg.
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return listaResultado
    End Function
    ''' <summary>
    ''' Copies the first row of Tables(0) into _Cols after resetting it. It assumes at least one
    ''' row, which ListKey checks before calling. Every column is converted with CInt, CDate or
    ''' CStr, so a DBNull in any of them throws to the caller. Consecutivo is neither selected by
    ''' ListKey nor copied here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        Dim y As DataRow
        y = Me._Data.Tables(0).Rows(0)
        Me._Cols.Modulo_Id = CInt(y.Item("Modulo_Id"))
        Me._Cols.Menu_Id = CInt(y.Item("Menu_Id"))
        Me._Cols.Opcion_Id = CInt(y.Item("Opcion_Id"))
        Me._Cols.Usuario_Id = CInt(y.Item("Usuario_Id"))
        Me._Cols.Opcion_Fec_Solicita = CDate(y.Item("Opcion_Fec_Solicita"))
        Me._Cols.Usuario_Autoriza = CInt(y.Item("Usuario_Autoriza"))
        Me._Cols.Opcion_Fec_Autoriza = CDate(y.Item("Opcion_Fec_Autoriza"))
        Me._Cols.Opcion_Estado = CStr(y.Item("Opcion_Estado"))
        Me._Cols.Opcion_Fec_Actualiza = CDate(y.Item("Opcion_Fec_Actualiza"))
        Me._Cols.Opcion_Documento_Llave = CStr(y.Item("Opcion_Documento_Llave"))
        Me._Cols.Opcion_Documento_Referencia = CStr(y.Item("Opcion_Documento_Referencia"))
        Me._Cols.Opcion_Documento_Validar = CStr(y.Item("Opcion_Documento_Validar"))
        y = Nothing
    End Sub

    ''' <summary>
    ''' Returns a fixed 1 without reading the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
End Class
End Namespace
