' Writes and reads the role/user change log in Seg_Bitacora_Rol_Usuario. Insert numbers each entry
' across the whole table through GetNext_Identity, stamps it with the application's clock and
' writes the record held in Col. Lista and Lista2 return the newest pTop entries for one Bit_Tipo,
' role and user, newest first. Lista2 also joins Seg_Usuario for the name of the user who made the
' change and computes a label class per change type. Errors are logged with Save_Msg, kept in
' _MsgError and surfaced as False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Namespace WELVAVEX.Seguridad
Public Class TSegBitacoraRolUsuario : Inherits WELVAVEX.AccesoTablas.TManagerTable



    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The record Insert reads; Insert also writes the new Consecutivo back into it, so a caller
    ''' can read the assigned number afterwards.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegSegBitacoraRolUsuario

    Public Property Col() As WELVAVEX.AccesoTablas.TRegSegBitacoraRolUsuario

        Get
            Col = _Cols

        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegSegBitacoraRolUsuario)
            _Cols = Value

        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try


            Dim Proc As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Proc.Table = "Seg_Bitacora_Rol_Usuario"
            ' The number is taken before the insert is built. If the MAX query fails, its
            ' exception reaches the Catch below and Insert returns False.
            _Cols.Consecutivo = Me.GetNext_Identity
            Proc.Into("Consecutivo", New WELVAVEX.AccesoDatos.TValue(_Cols.Consecutivo))
            Proc.Into("Bit_Tipo", New WELVAVEX.AccesoDatos.TValue(_Cols.Bit_Tipo))
            Proc.Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rol_Id))
            Proc.Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            Proc.Into("Bit_Tipo_Cambio", New WELVAVEX.AccesoDatos.TValue(_Cols.Bit_Tipo_Cambio))
            Proc.Into("Bit_Descripcion", New WELVAVEX.AccesoDatos.TValue(_Cols.Bit_Descripcion))
            ' Now is the clock of the machine running this code, not the database server's.
            Proc.Into("Bit_Fecha_Ingreso", New WELVAVEX.AccesoDatos.TValue(Now))
            Proc.Into("Bit_Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Bit_Usuario_Id))

            If Proc.Execute Then
                Return True
            Else
                Save_Msg(Me, Proc.MSG_Error, "Insert")
                Me._MsgError = Proc.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException

    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException
    End Function


    'Funciones Agregadas
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        ' Always returns False without querying; the filtered reads are in Lista and Lista2.
        Return False
    End Function

    ''' <summary>
    ''' Returns up to pTop entries matching the given type, role and user, ordered by Consecutivo
    ''' from highest to lowest. Returns Nothing on a query or conversion error and an empty list
    ''' when nothing matches.
    ''' </summary>
    Public Function Lista(ByVal pBit_Tipo As String, ByVal pBit_Tipo_Cambio As String, pTop As Integer, Optional ByVal pUsuario_Id As Integer = 0, Optional ByVal pRol_Id As Integer = 0) As List(Of TRegSegBitacoraRolUsuario)
        Dim _Return As New List(Of TRegSegBitacoraRolUsuario)
        Try

            Dim qBitacora As New TQuery(Me._Transaccion.Conexion)


            ' TOP is spliced into the first selected field as raw text; pTop is an Integer, so
            ' only digits go in. For example, 20 gives "Top 20 Consecutivo", and 0 returns no
            ' rows.
            qBitacora.Selected(New TField("Top " + pTop.ToString + " Consecutivo"))
            qBitacora.Selected(New TField("A", "Bit_Tipo", "Bit_Tipo"))
            qBitacora.Selected(New TField("A", "Rol_Id", "Rol_Id"))
            qBitacora.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            qBitacora.Selected(New TField("A", "Bit_Tipo_Cambio", "Bit_Tipo_Cambio"))
            qBitacora.Selected(New TField("A", "Bit_Descripcion", "Bit_Descripcion"))
            qBitacora.Selected(New TField("A", "Bit_Fecha_Ingreso", "Bit_Fecha_Ingreso"))
            qBitacora.Selected(New TField("A", "Bit_Usuario_Id", "Bit_Usuario_Id"))

            qBitacora.From(New TFrom("Seg_Bitacora_Rol_Usuario", "A", True))
            ' An empty Bit_Tipo_Cambio drops this filter, so every change type is returned. In
            ' Visual Basic a Nothing string also equals String.Empty and drops it too.
            If pBit_Tipo_Cambio <> String.Empty Then
                qBitacora.Where(New TField("A", "Bit_Tipo_Cambio"), OperadoresFiltros.Igual, New TValue(pBit_Tipo_Cambio))
            End If
            qBitacora.Where(New TField("A", "Bit_Tipo"), OperadoresFiltros.Igual, New TValue(pBit_Tipo))
            ' The role and user filters are always applied, so the default 0 matches only rows
            ' stored with 0, not any value. For example, passing user 5 and no role returns user
            ' 5's entries whose Rol_Id is 0.
            qBitacora.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            qBitacora.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            ' Descending order combined with TOP keeps the latest pTop entries, not the earliest.
            qBitacora.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Descendente)
            If qBitacora.Open Then

                For Each Rw As DataRow In qBitacora.Data.Rows
                    Dim _NewR As New TRegSegBitacoraRolUsuario

                    ' Each column is converted straight into the record, so a DBNull in any of
                    ' these columns raises an error and the Catch below returns Nothing.
                    _NewR.Rol_Id = Rw!rol_id
                    _NewR.Usuario_Id = Rw!Usuario_Id
                    _NewR.Bit_Descripcion = Rw!Bit_Descripcion
                    _NewR.Bit_Fecha_Ingreso = Rw!Bit_Fecha_Ingreso
                    _NewR.Bit_Tipo = Rw!Bit_Tipo
                    _NewR.Bit_Tipo_Cambio = Rw!Bit_Tipo_Cambio
                    _NewR.Bit_Usuario_Id = Rw!Bit_Usuario_Id
                    _NewR.Consecutivo = Rw!Consecutivo
                    _Return.Add(_NewR)
                Next

            Else
                Save_Msg(Me, qBitacora.MSG_Error, "List")
                Me._MsgError = qBitacora.MSG_Error
                ' Nothing here means the query failed, while an empty list means no matches;
                ' callers must tell the two apart.
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
        Return _Return
    End Function

    ''' <summary>
    ''' Same filters, TOP and ordering as Lista, plus the author's name and a label class. Unlike
    ''' Lista, it returns Nothing when no rows match as well as on errors.
    ''' </summary>
    Public Function Lista2(ByVal pBit_Tipo As String, ByVal pBit_Tipo_Cambio As String, pTop As Integer, Optional ByVal pUsuario_Id As Integer = 0, Optional ByVal pRol_Id As Integer = 0) As List(Of TRegSegBitacoraRolUsuario)
        Dim _Return As New List(Of TRegSegBitacoraRolUsuario)


        Try

            Dim qBitacora As New TQuery(Me._Transaccion.Conexion)

            ' An inner join on the author id, so entries whose Bit_Usuario_Id has no row in
            ' Seg_Usuario are left out. The list can therefore hold fewer than pTop entries even
            ' when the log has more.
            Dim J As New TJoin(TTipoJoin.Inner, "Seg_Usuario", "B", True)
            J.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Bit_Usuario_Id"))

            ' ISNULL turns a null Bit_Tipo_Cambio into an empty string before the cases are
            ' compared. NOTA, CAMBIO, CLAVE and IMAGEN map to uk-label-warning; CLIENTE, VENDEDOR
            ' and REPARTIDOR map to uk-label-success; SUCURSALES, MENU, OPCIONES and ROLES map to
            ' an empty string. For example, a CLIENTE entry gets uk-label-success.
            Dim TyC As New TCase(New TIsNull(New TField("A", "Bit_Tipo_Cambio"), New TValue("")), New TValue(""), "Color_Etiqueta")
            TyC.AddWhen(New TValue("NOTA"), New TValue("uk-label-warning"))
            TyC.AddWhen(New TValue("CAMBIO"), New TValue("uk-label-warning"))
            TyC.AddWhen(New TValue("CLAVE"), New TValue("uk-label-warning"))
            TyC.AddWhen(New TValue("CLIENTE"), New TValue("uk-label-success"))
            TyC.AddWhen(New TValue("VENDEDOR"), New TValue("uk-label-success"))
            TyC.AddWhen(New TValue("REPARTIDOR"), New TValue("uk-label-success"))
            TyC.AddWhen(New TValue("IMAGEN"), New TValue("uk-label-warning"))
            TyC.AddWhen(New TValue("SUCURSALES"), New TValue(""))
            TyC.AddWhen(New TValue("MENU"), New TValue(""))
            TyC.AddWhen(New TValue("OPCIONES"), New TValue(""))
            TyC.AddWhen(New TValue("ROLES"), New TValue(""))

            ' The raw TOP text names the column with the A. prefix here, since this query reads
            ' from two tables.
            qBitacora.Selected(New TField("Top " + pTop.ToString + " A.Consecutivo"))
            qBitacora.Selected(New TField("A", "Bit_Tipo", "Bit_Tipo"))
            qBitacora.Selected(New TField("A", "Rol_Id", "Rol_Id"))
            qBitacora.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            qBitacora.Selected(New TField("A", "Bit_Tipo_Cambio", "Bit_Tipo_Cambio"))
            qBitacora.Selected(New TField("A", "Bit_Descripcion", "Bit_Descripcion"))
            qBitacora.Selected(New TField("A", "Bit_Fecha_Ingreso", "Bit_Fecha_Ingreso"))
            qBitacora.Selected(New TField("A", "Bit_Usuario_Id", "Bit_Usuario_Id"))
            qBitacora.Selected(New TField("B", "Usuario_Nombre"))
            qBitacora.Selected(TyC)
            qBitacora.From(New TFrom("Seg_Bitacora_Rol_Usuario", "A", True))
            qBitacora.From(J)
            If pBit_Tipo_Cambio <> String.Empty Then
                qBitacora.Where(New TField("A", "Bit_Tipo_Cambio"), OperadoresFiltros.Igual, New TValue(pBit_Tipo_Cambio))
            End If
            qBitacora.Where(New TField("A", "Bit_Tipo"), OperadoresFiltros.Igual, New TValue(pBit_Tipo))
            qBitacora.Where(New TField("A", "Rol_Id"), OperadoresFiltros.Igual, New TValue(pRol_Id))
            qBitacora.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_Id))
            qBitacora.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Descendente)
            If qBitacora.Open Then
                ' With no rows the method returns Nothing instead of an empty list, so Nothing
                ' from Lista2 does not by itself mean an error.
                If qBitacora.RowCount > 0 Then


                    ' Builds one record per row from the same columns as Lista, plus
                    ' Usuario_Nombre and Color_Etiqueta. A DBNull in any of them raises an error,
                    ' which the Catch turns into Nothing.
                    _Return = (From A In qBitacora.Data.Rows
                               Select New TRegSegBitacoraRolUsuario With {
                           .Rol_Id = A("Rol_Id"),
                           .Usuario_Id = A("Usuario_Id"),
                           .Bit_Descripcion = A("Bit_Descripcion"),
                           .Bit_Fecha_Ingreso = A("Bit_Fecha_Ingreso"),
                           .Bit_Tipo = A("Bit_Tipo"),
                           .Bit_Tipo_Cambio = A("Bit_Tipo_Cambio"),
                           .Bit_Usuario_Id = A("Bit_Usuario_Id"),
                           .Consecutivo = A("Consecutivo"),
                           .Usuario_Nombre = A("Usuario_Nombre"),
                           .Color_Etiqueta = A("Color_Etiqueta")
                            }).ToList

                Else
                    _Return = Nothing
                End If
            Else
                Save_Msg(Me, qBitacora.MSG_Error, "List")
                Me._MsgError = qBitacora.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
        Return _Return
    End Function
    Protected Overrides Sub Record_Load()
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' The numbering is table-wide, not per type: the highest Consecutivo plus one, so 250 gives
    ''' 251. An empty table gives 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qMax As New TQuery(Me._Transaccion.Conexion)

        qMax.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
        qMax.From(New TFrom("Seg_Bitacora_Rol_Usuario", "A", True))
        If qMax.Open Then
            If IsDBNull(qMax.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return qMax.Data.Rows(0).Item("Maximo") + 1
            End If
        End If
        ' Reached only when the MAX query fails to open; Insert catches the exception and returns
        ' False with its message.
        Throw New Exception(qMax.MSG_Error)
    End Function
End Class
End Namespace
