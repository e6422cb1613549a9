' Manages the rows of the Kiosco_x_Sucursal table, each linking a Kiosco_Id to an Emp_Id and
' Suc_Id pair. Statements are built with the TQuery, TInsert and TDelete builders on the
' connection of the inherited _Transaccion. Callers fill the key fields of Col first, and Insert,
' Remove, Save and the queries all read them from that one shared _Cols object. Each query
' replaces _Data with a single result table, and only ListKey copies its first row back into _Cols
' through Record_Load. The public data methods return a Boolean; when a builder fails or an
' exception is caught, the text is logged through MENSAJES and kept in _MsgError rather than
' thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TKioscoxSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the key values that every statement below filters or inserts by; Record_Load
    ''' overwrites it and the empty-result paths reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegKioscoxSucursal

    ''' <summary>
    ''' _Transaccion, _Data, _Eof and _MsgError, used throughout, are members inherited from
    ''' TManagerTable; this class only forwards the connection.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub


    ''' <summary>
    ''' Setting Col swaps the object all methods read from, so keys must be assigned on the current
    ''' instance before each call.
    ''' </summary>
    Public Property Col As TRegKioscoxSucursal
        Get
            Return _Cols
        End Get
        Set(value As TRegKioscoxSucursal)
            _Cols = value
        End Set
    End Property

    'ALERTA LA CLAVE PRIMARIA DEBE SER ESPECIFICADA COMO PARTE DEL WHERE


    Public Overrides Function Insert() As Boolean
        ' Check-then-insert: the SELECT on all three key columns runs first, and the row is
        ' written only if it finds nothing.
        Try
            Dim Query1 As New TQuery(_Transaccion.Conexion)

            Query1.Selected(New TField("A", "Suc_Id"))
            Query1.Selected(New TField("A", "Emp_Id"))

            Query1.From(New TFrom("Kiosco_x_Sucursal", "A", True))

            Query1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query1.Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))


            If Query1.Open() Then
                ' When a matching row already exists, nothing is written and the function falls
                ' through with its default False, with no message logged or stored in _MsgError.
                If Not Query1.RowCount > 0 Then
                    Dim Insert1 As New TInsert(_Transaccion.Conexion)
                    Insert1.Table = "Kiosco_x_Sucursal"

                    Insert1.Into("Kiosco_Id", New TValue(_Cols.Kiosco_Id))
                    Insert1.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Insert1.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    ' The timestamp is taken from the local clock of the running application, not
                    ' from the database server.
                    Insert1.Into("Kiosko_Fec_Ult_Actualizacion", New TValue(Now))

                    If Insert1.Execute Then
                        Insert = True
                    Else
                        MENSAJES.Save_Msg(Me, Insert1.MSG_Error, "Insert")
                        _MsgError = Insert1.MSG_Error
                        Insert = False
                    End If
                End If
            Else
                ' Insert returns False when the duplicate check itself cannot be opened.
                MENSAJES.Save_Msg(Me, Query1.MSG_Error, "Insert")
                _MsgError = Query1.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function


    Public Overrides Function Modify() As Boolean
        ' Nothing converted to Boolean is False, so Modify reports False and sends no statement.
        Return Nothing
    End Function


    Public Overrides Function Remove() As Boolean
        Try

            Dim delete1 As New TDelete(_Transaccion.Conexion)

            ' VB treats a Nothing string as equal to "", so both an unset and an empty Lista take
            ' this branch. That deletes every row for the Kiosco_Id and Emp_Id pair whatever its
            ' Suc_Id. For example, Kiosco_Id 5 and Emp_Id 1 with three branches removes all three
            ' rows.
            If _Cols.Lista = "" Then
                delete1.Table = "Kiosco_x_Sucursal"
                delete1.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
                delete1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Else

                ' With Lista "3,7", only the rows for Suc_Id 3 and 7 under the same Kiosco_Id and
                ' Emp_Id are deleted. A malformed Lista makes ListaEnteros throw, which lands in
                ' the Catch below and returns False.
                delete1.Table = "Kiosco_x_Sucursal"
                delete1.Where(New TField("Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
                delete1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Lista goes in as a field, not a bound value, so it is rebuilt from its
                ' integer ids before being written into the IN condition, for example "3,7,12".
                delete1.Where(New TField("Suc_Id"), OperadoresFiltros.En, New TField(ListaEnteros(_Cols.Lista)))

            End If

            If Not delete1.Execute Then
                MENSAJES.Save_Msg(Me, delete1.MSG_Error, "Remove")
                _MsgError = delete1.MSG_Error
                Remove = False
            Else
                Remove = True
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function


    ''' <summary>
    ''' Filters on Kiosco_Id alone, so several rows for different Emp_Id or Suc_Id values can come
    ''' back. All of them stay in _Data, but only the first is loaded into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try


            Dim Query1 As New TQuery(_Transaccion.Conexion)

            Query1.Selected(New TField("A", "Kiosco_Id"))
            Query1.Selected(New TField("A", "Emp_Id"))
            Query1.Selected(New TField("A", "Suc_Id"))
            Query1.Selected(New TField("A", "Kiosco_Terminal"))
            Query1.Selected(New TField("A", "Kiosko_Fec_Ult_Actualizacion"))

            Query1.From(New TFrom("Kiosco_x_Sucursal", "A", True))


            Query1.Where(New TField("A", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))


            If Query1.Open Then
                If Query1.RowCount > 0 Then
                    _Eof = False

                    ' Clear must run before the Add, because Record_Load reads Tables(0) and would
                    ' otherwise see an older result table.
                    Clear()

                    _Data.Tables.Add(Query1.Data)
                    Record_Load()

                    ListKey = True
                Else
                    ' An empty result is a normal outcome, not a builder error: it sets _Eof and a
                    ' message but is not logged, and _Cols is reset so stale keys do not survive.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                MENSAJES.Save_Msg(Me, Query1.MSG_Error, "ListKey")
                _MsgError = Query1.MSG_Error
                ListKey = False
            End If


        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message

            ListKey = False
        End Try
    End Function


    ''' <summary>
    ''' Reads only _Cols.Emp_Id and lists the active branches of Sucursal for it, each with the
    ''' names of its Cadena, Zona, Tipo_Sucursal and three Nivel rows. No kiosk filter is applied.
    ''' </summary>
    Public Function Empresas_x_Kiosco() As Boolean
        Try
            Dim Query1 As New TQuery(_Transaccion.Conexion)

            Dim Join1 As New TJoin(TTipoJoin.Inner, "Cadena", "C", True)
            Dim Join2 As New TJoin(TTipoJoin.Inner, "Zona", "Z", True)
            Dim Join3 As New TJoin(TTipoJoin.Inner, "Tipo_Sucursal", "TP", True)
            ' All joins are inner, so a Sucursal row missing any one of its six lookup rows is
            ' dropped from the result rather than returned with empty names.
            Dim Join4 As New TJoin(TTipoJoin.Inner, "Nivel1", "N1", True)
            Dim Join5 As New TJoin(TTipoJoin.Inner, "Nivel2", "N2", True)
            Dim Join6 As New TJoin(TTipoJoin.Inner, "Nivel3", "N3", True)

            Join1.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join1.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))
            Join2.Where(New TField("Z", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join2.Where(New TField("Z", "Zona_Id"), OperadoresFiltros.Igual, New TField("S", "Zona_Id"))
            Join3.Where(New TField("TP", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join3.Where(New TField("TP", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("S", "TipoSucursal_Id"))
            Join4.Where(New TField("N1", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join4.Where(New TField("N1", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            ' Nivel2 is matched on its Nivel1_id as well, and Nivel3 on both parent levels, so a
            ' level id counts only under its own parents.
            Join5.Where(New TField("N2", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join5.Where(New TField("N2", "Nivel2_id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_id"))
            Join5.Where(New TField("N2", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            Join6.Where(New TField("N3", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join6.Where(New TField("N3", "Nivel3_id"), OperadoresFiltros.Igual, New TField("S", "Nivel3_id"))
            Join6.Where(New TField("N3", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            Join6.Where(New TField("N3", "Nivel2_id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_id"))

            Query1.Selected(New TField("S", "Emp_Id"))
            Query1.Selected(New TField("S", "Suc_Id"))
            Query1.Selected(New TField("S", "Suc_Nombre"))
            Query1.Selected(New TField("S", "Cadena_Id"))
            Query1.Selected(New TField("C", "Cadena_Nombre"))
            Query1.Selected(New TField("Z", "Zona_Id"))
            Query1.Selected(New TField("Z", "Zona_Nombre"))
            Query1.Selected(New TField("TP", "TipoSucursal_Id"))
            Query1.Selected(New TField("TP", "TipoSucursal_Nombre"))
            Query1.Selected(New TField("N1", "Nivel1_id"))
            Query1.Selected(New TField("N1", "Nivel1_Nombre"))
            Query1.Selected(New TField("N2", "Nivel2_id"))
            Query1.Selected(New TField("N2", "Nivel2_Nombre"))
            Query1.Selected(New TField("N3", "Nivel3_id"))
            Query1.Selected(New TField("N3", "Nivel3_Nombre"))

            Query1.From(New TFrom("Sucursal", "S", True))
            Query1.From(Join1)
            Query1.From(Join2)
            Query1.From(Join3)
            Query1.From(Join4)
            Query1.From(Join5)
            Query1.From(Join6)
            Query1.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Suc_Activo is compared with the integer 1, so only rows holding exactly that value
            ' are listed.
            Query1.Where(New TField("S", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Query1.Open Then
                If Query1.RowCount > 0 Then

                    ' Clear first so this table is Tables(0), not one of an earlier result.
                    Clear()
                    _Data.Tables.Add(Query1.Data)

                    ' The table is left in _Data for the caller to read; Record_Load is not
                    ' called, so _Cols keeps the keys that were passed in.
                    Empresas_x_Kiosco = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Empresas_x_Kiosco = False
                End If
            Else
                MENSAJES.Save_Msg(Me, Query1.MSG_Error, "ListKey")
                _MsgError = Query1.MSG_Error
                Empresas_x_Kiosco = False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message

            Empresas_x_Kiosco = False
        End Try
    End Function


    ''' <summary>
    ''' Starts from the link table with Kiosco_Id as the only key filter. It returns, for every
    ''' active branch linked to that kiosk, the same descriptive columns as Empresas_x_Kiosco plus
    ''' Kiosco_Terminal from the link row.
    ''' </summary>
    Public Function Kiosco_x_Sucursal() As Boolean
        Try

            Dim Query1 As New TQuery(_Transaccion.Conexion)

            ' The branch is joined on both Emp_id and Suc_id from the link row, since a Suc_id is
            ' matched within its Emp_id. The other lookups then hang off S exactly as in
            ' Empresas_x_Kiosco.
            Dim Join1 As New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
            Dim Join2 As New TJoin(TTipoJoin.Inner, "Cadena", "C", True)
            Dim Join3 As New TJoin(TTipoJoin.Inner, "Zona", "Z", True)
            Dim Join4 As New TJoin(TTipoJoin.Inner, "Tipo_Sucursal", "TP", True)
            Dim Join5 As New TJoin(TTipoJoin.Inner, "Nivel1", "N1", True)
            Dim Join6 As New TJoin(TTipoJoin.Inner, "Nivel2", "N2", True)
            Dim Join7 As New TJoin(TTipoJoin.Inner, "Nivel3", "N3", True)

            Join1.Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TField("KXS", "Emp_id"))
            Join1.Where(New TField("S", "Suc_id"), OperadoresFiltros.Igual, New TField("KXS", "Suc_id"))
            Join2.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join2.Where(New TField("C", "Cadena_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))
            Join3.Where(New TField("Z", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join3.Where(New TField("Z", "Zona_Id"), OperadoresFiltros.Igual, New TField("S", "Zona_Id"))
            Join4.Where(New TField("TP", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join4.Where(New TField("TP", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("S", "TipoSucursal_Id"))
            Join5.Where(New TField("N1", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join5.Where(New TField("N1", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            Join6.Where(New TField("N2", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join6.Where(New TField("N2", "Nivel2_id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_id"))
            Join6.Where(New TField("N2", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            Join7.Where(New TField("N3", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            Join7.Where(New TField("N3", "Nivel3_id"), OperadoresFiltros.Igual, New TField("S", "Nivel3_id"))
            Join7.Where(New TField("N3", "Nivel1_id"), OperadoresFiltros.Igual, New TField("S", "Nivel1_id"))
            Join7.Where(New TField("N3", "Nivel2_id"), OperadoresFiltros.Igual, New TField("S", "Nivel2_id"))

            Query1.Selected(New TField("S", "Emp_Id"))
            Query1.Selected(New TField("S", "Suc_Id"))
            Query1.Selected(New TField("S", "Suc_Nombre"))
            Query1.Selected(New TField("S", "Cadena_Id"))
            Query1.Selected(New TField("C", "Cadena_Nombre"))
            Query1.Selected(New TField("Z", "Zona_Id"))
            Query1.Selected(New TField("Z", "Zona_Nombre"))
            Query1.Selected(New TField("TP", "TipoSucursal_Id"))
            Query1.Selected(New TField("TP", "TipoSucursal_Nombre"))
            Query1.Selected(New TField("N1", "Nivel1_id"))
            Query1.Selected(New TField("N1", "Nivel1_Nombre"))
            Query1.Selected(New TField("N2", "Nivel2_id"))
            Query1.Selected(New TField("N2", "Nivel2_Nombre"))
            Query1.Selected(New TField("N3", "Nivel3_id"))
            Query1.Selected(New TField("N3", "Nivel3_Nombre"))
            Query1.Selected(New TField("KXS", "Kiosco_Terminal"))

            Query1.From(New TFrom("Kiosco_x_Sucursal", "KXS", True))
            Query1.From(Join1)
            Query1.From(Join2)
            Query1.From(Join3)
            Query1.From(Join4)
            Query1.From(Join5)
            Query1.From(Join6)
            Query1.From(Join7)
            Query1.Where(New TField("KXS", "Kiosco_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Kiosco_Id))
            ' A link to an inactive branch is filtered out here, so a kiosk whose branches are all
            ' inactive gets the "No hay datos" path.
            Query1.Where(New TField("S", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

            If Query1.Open Then
                If Query1.RowCount > 0 Then

                    ' Clear first so this table is Tables(0), not one of an earlier result.
                    Clear()
                    _Data.Tables.Add(Query1.Data)

                    ' As in Empresas_x_Kiosco, the rows are only left in _Data, and _Cols is not
                    ' reloaded.
                    Kiosco_x_Sucursal = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Kiosco_x_Sucursal = False
                End If
            Else
                MENSAJES.Save_Msg(Me, Query1.MSG_Error, "ListKey")
                _MsgError = Query1.MSG_Error
                Kiosco_x_Sucursal = False
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message

            Kiosco_x_Sucursal = False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Insert, no existence check runs first, so the three keys go straight to the database
    ''' in the transaction begun on the next line.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim insert1 As New TInsert(_Transaccion.Conexion)

            insert1.Table = "Kiosco_x_Sucursal"

            insert1.Into("Kiosco_Id", New TValue(_Cols.Kiosco_Id))
            insert1.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            insert1.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            insert1.Into("Kiosko_Fec_Ult_Actualizacion", New TValue(Now))

            If insert1.Execute Then
                Save = True
            Else
                MENSAJES.Save_Msg(Me, insert1.MSG_Error, "Insert")
                _MsgError = insert1.MSG_Error
                Save = False
            End If
        Catch ex As Exception
            ' Only the exception path calls RollBack on the transaction opened above. This log
            ' entry is tagged with ex.Source rather than a method name.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()

            Save = False
        End Try
    End Function


    ''' <summary>
    ''' Called by ListKey right after Clear and Add, so Tables(0) has at least one row here. Only
    ''' the three key columns are copied, and CInt throws if any of them is DBNull.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Kiosco_Id = CInt(.Item("Kiosco_Id"))
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
        End With
    End Sub


    ''' <summary>
    ''' Normalises a comma list of ids before it is placed in an IN condition. Each piece goes
    ''' through Integer.Parse with the invariant culture, which accepts surrounding spaces and a
    ''' sign. So " 3, 07,12" becomes "3,7,12".
    ''' </summary>
    Private Shared Function ListaEnteros(pLista As String) As String
        Dim partes As String() = pLista.Split(","c)
        For i As Integer = 0 To partes.Length - 1
            ' An empty piece such as the middle of "3,,7", or any non-digit text, raises
            ' FormatException. A value past Integer range raises OverflowException, and either
            ' aborts the whole delete.
            partes(i) = Integer.Parse(partes(i), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", partes)
    End Function


    ''' <summary>
    ''' Returns the fixed value 1 for every call, without reading the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1

    End Function
End Class
