' Reads and replaces the branch links of a coupon promotion in Promocion_Cupon_Sucursal.
' Lista_Localizacion reads the links for the key in Col and marks each record Activo.
' Insertar_Lista_Sucursal takes such records back: it deletes each branch's row and inserts it
' again when Activo is set, all inside one transaction on the inherited _Transaccion. A list read
' here with Activo cleared on some entries therefore unlinks those branches when saved.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The branches taking part in a coupon promotion, in Promocion_Cupon_Sucursal (Emp_Id,
''' Promocion_Cupon_Id, Suc_Id).
''' </summary>
Public Class TPromoCuponSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New TRegPromoCuponSucursal

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegPromoCuponSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPromoCuponSucursal)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' The branches linked to the promotion in Col (Emp_Id, Promocion_Id), each Activo. An empty
    ''' list when none, Nothing on error.
    ''' </summary>
    Public Function Lista_Localizacion() As List(Of TRegPromoCuponSucursal)
        Try
            Dim S As New TQuery(_Transaccion.Conexion)
            ' The columns are aliased (Id, Fecha), and the projection below reads them by those
            ' aliases, so a renamed alias must change in both places.
            S.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            S.Selected(New TField("A", "Promocion_Cupon_Id", "Id"))
            S.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            S.Selected(New TField("A", "Promocion_Fec_Actualizacion", "Fecha"))
            S.From(New TFrom("Promocion_Cupon_Sucursal", "A", True))
            S.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            S.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
            If Not S.Open Then Throw New Exception(S.MSG_Error)
            ' Every returned record gets Activo True, because only linked branches have rows. A
            ' null stamp becomes 1900/01/01, and the key columns go through CInt unchecked.
            Return (From Fila As DataRow In S.Data.Rows
                    Select New TRegPromoCuponSucursal With {
                        .Emp_Id = CInt(Fila("Emp_Id")),
                        .Promocion_Id = CInt(Fila("Id")),
                        .Sucursal_Id = CInt(Fila("Suc_Id")),
                        .Fecha_Actualizacion = IIf(IsDBNull(Fila("Fecha")), CDate("1900/01/01"), Fila("Fecha")),
                        .Activo = True}).ToList
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a branch selection in one transaction: an active branch is linked unless it already
    ''' is, an inactive one is unlinked.
    ''' </summary>
    Public Function Insertar_Lista_Sucursal(ByVal pListaSuc As List(Of TRegPromoCuponSucursal)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Uses the keys of each list entry, not Col, so one call can touch several promotions.
            ' An empty list commits a transaction with nothing done.
            For Each Suc As TRegPromoCuponSucursal In pListaSuc
                ' Deleting before inserting means a branch that is already linked ends with one
                ' row and a fresh stamp, not a second row.
                Dim Del As New TDelete(_Transaccion.Conexion)
                Del.Table = "Promocion_Cupon_Sucursal"
                Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Suc.Emp_Id))
                Del.Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(Suc.Promocion_Id))
                Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Suc.Sucursal_Id))
                ' Any failing statement throws, so the Catch rolls back every delete and insert
                ' already made for earlier entries of the list.
                If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
                If Suc.Activo Then
                    Dim Ins As New TInsert(_Transaccion.Conexion)
                    Ins.Table = "Promocion_Cupon_Sucursal"
                    Ins.Into("Emp_Id", New TValue(Suc.Emp_Id))
                    Ins.Into("Promocion_Cupon_Id", New TValue(Suc.Promocion_Id))
                    Ins.Into("Suc_Id", New TValue(Suc.Sucursal_Id))
                    Ins.Into("Promocion_Fec_Actualizacion", New TValue(Now))
                    If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

End Class
