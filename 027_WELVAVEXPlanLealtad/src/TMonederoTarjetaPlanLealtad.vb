' Manages loyalty and gift cards and the movements that change their balance. Each balance
' operation loads and checks the card through Tarjeta_Plan or Consulta_GifsCard, which call
' ListKey and fill Col. It then calls Movimiento, which uses Nuevo_Mov to build a fresh Mov,
' inserts one movement row, writes the new balance to the card row, and copies that balance back
' into Col. Col and Mov are shared by every call and overwritten each time, so a caller must read
' them straight after the operation it cares about. Bonifica and Reverso_Bonifica first run
' Consulta_Descuento, because the amount they post is the Mov.Acumula that it computes.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Namespace WELVAVEX.PlanLealtad
    ''' <summary>
    ''' The loyalty cards of table Monedero_Tarjetas (key MonederoTarj_Id) and their balance
    ''' movements in Monedero_Tarjetas_Mov. Col holds the card; Mov the last movement made.
    ''' Origins of a movement: PA payment, OC payment of a purchase order, RP reversed payment,
    ''' BO bonus, RB reversed bonus, RG gift card top-up, RE restart of the balance.
    ''' </summary>
    Public Class TMonederoTarjetaPlanLealtad
        Inherits TManagerTable

        ''' <summary>
        ''' Holds the card from the last successful lookup. Tarjeta_Plan and Activacion_Monto write
        ''' Id into it before looking up. After a failed lookup, Col has the new Id but keeps the
        ''' other fields of the previous card.
        ''' </summary>
        Private _Cols As New TRegMonederoTarjetaPlanLealtad
        ''' <summary>
        ''' Nuevo_Mov replaces this with a new instance on every movement or discount query, so a
        ''' reference obtained earlier from Mov keeps the old values.
        ''' </summary>
        Private _Mov As New TRegMonederoTarjetasMov

        ''' <summary>
        ''' Setting a record here makes it the target of the next lookup's Id. Record_Load then
        ''' replaces it with a new record instead of filling it.
        ''' </summary>
        Public Property Col() As TRegMonederoTarjetaPlanLealtad
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegMonederoTarjetaPlanLealtad)
                _Cols = Value
            End Set
        End Property

        Public ReadOnly Property Mov() As TRegMonederoTarjetasMov
            Get
                Return _Mov
            End Get
        End Property

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        ''' <summary>
        ''' Searches by card number alone, with no company filter. Tarjeta_Plan checks the company
        ''' and plan afterwards.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim MQuery As New TQuery(_Transaccion.Conexion)
                MQuery.Selected(New TField("A", "*"))
                MQuery.From(New TFrom("Monedero_Tarjetas", "A", True))
                MQuery.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If Not MQuery.Open Then
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "ListKey")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
                ' No row means no card: Col is not reloaded and False is returned.
                If MQuery.RowCount = 0 Then
                    _Eof = True
                    _MsgError = "La tarjeta " & _Cols.Id & " no existe."
                    Return False
                End If
                _Eof = False
                ' Clear runs before the result is added, so Tables(0), which Record_Load reads, is
                ' this query's result.
                Clear()
                _Data.Tables.Add(MQuery.Data)
                Record_Load()
                Return True
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads the gift card in Col.Id; False when it does not exist, is inactive or blocked.
        ''' </summary>
        Public Function Consulta_GifsCard() As Boolean
            ' Checks only existence and active or blocked state, not company or plan.
            If Not ListKey() Then Return False
            Return Activa()
        End Function

        ''' <summary>
        ''' Posts a top-up with branch, register and ticket set to 0. The card's own Usuario_Id is
        ''' recorded as the user. Example: balance 50, recharge 20, so Final is 70 and
        ''' MonederoTarj_Ult_Recarga is set.
        ''' </summary>
        Public Function RecargaGifsCard(ByVal pMonto As Double) As Boolean
            If pMonto <= 0 Then
                _MsgError = "El monto de la recarga debe ser mayor a cero."
                Return False
            End If
            If Not Consulta_GifsCard() Then Return False
            Return Movimiento(_Cols.Emp_Id, 0, 0, 0, "", pMonto, 0, _Cols.Usuario_Id, "RG")
        End Function

        ''' <summary>
        ''' Same as Activacion_Monto with an opening balance of 0.
        ''' </summary>
        Public Function Activacion(ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pRangoInicial As Integer, ByVal pRangoFinal As Integer,
                                   ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As Boolean
            Return Activacion_Monto(pEmp_Id, pPlan_Id, pRangoInicial, pRangoFinal, 0, pUsuario, pCategoria, pDescripcion)
        End Function

        ''' <summary>
        ''' Creates active the cards numbered pRangoInicial to pRangoFinal in plan pPlan_Id, each
        ''' with balance pMonto. A number already in use stops the activation.
        ''' </summary>
        Public Function Activacion_Monto(ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pRangoInicial As Integer, ByVal pRangoFinal As Integer,
                                         ByVal pMonto As Integer, ByVal pUsuario As Integer, ByVal pCategoria As Integer, ByVal pDescripcion As String) As Boolean
            Try
                ' Equal bounds are allowed and create exactly one card.
                If pRangoFinal < pRangoInicial Then
                    _MsgError = "El rango final es menor al rango inicial."
                    Return False
                End If
                ' Each number is checked and inserted on its own. Example: for 100 to 102 where
                ' 101 exists, card 100 is inserted, then the loop stops at 101 with "ya existe".
                ' This method does not remove the card already inserted.
                For Numero As Integer = pRangoInicial To pRangoFinal
                    ' The number becomes the Id as plain text, so ids carry no leading zeros.
                    ' Col.Id ends on the last number tried.
                    _Cols.Id = CStr(Numero)
                    ' A successful lookup here also reloads Col with the existing card.
                    If ListKey() Then
                        _MsgError = "La tarjeta " & Numero & " ya existe."
                        Return False
                    End If
                    Dim MQuery As New TInsert(_Transaccion.Conexion)
                    MQuery.Table = "Monedero_Tarjetas"
                    MQuery.Into("Emp_Id", New TValue(pEmp_Id))
                    MQuery.Into("Monedero_Id", New TValue(pPlan_Id))
                    MQuery.Into("MonederoTarj_Id", New TValue(CStr(Numero)))
                    ' The opening balance goes straight into the card. No movement row is written
                    ' for it.
                    MQuery.Into("MonederoTarj_Saldo", New TValue(CDbl(pMonto)))
                    MQuery.Into("MonederoTarj_Activa", New TValue(True))
                    MQuery.Into("MonederoTarj_Bloqueada", New TValue(False))
                    MQuery.Into("MonederoTarj_Ingreso", New TValue(Now))
                    MQuery.Into("MonederoTarj_Activacion", New TValue(Now))
                    MQuery.Into("MonederoTarj_Categoria", New TValue(pCategoria))
                    MQuery.Into("MonederoTarj_Descripcion", New TValue(pDescripcion))
                    MQuery.Into("MonederoTarj_Usuario_Id", New TValue(pUsuario))
                    MQuery.Into("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
                    If Not MQuery.Execute Then
                        Metodos.Save_Msg(Me, MQuery.MSG_Error, "Activacion")
                        _MsgError = MQuery.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Credits the card with the bonus of the products (see Consulta_Descuento).
        ''' </summary>
        Public Function Bonifica(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer,
                                 ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As Boolean
            ' The bonus is read from Mov as an argument before Movimiento replaces Mov, so the
            ' computed sum reaches the insert.
            If Not Consulta_Descuento(pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto) Then Return False
            Return Movimiento(pEmp_Id, pSuc_Id, pCaja_Id, pTicket, "", _Mov.Acumula, 0, _Cols.Usuario_Id, "BO", pProducto)
        End Function

        ''' <summary>
        ''' Computes, without saving, the bonus of each product: its total times the percentage of
        ''' its article in the plan (Monedero_Plan_Articulos); Articulo is "Laboratorio-Articulo".
        ''' Mov.Acumula gets the sum.
        ''' </summary>
        Public Function Consulta_Descuento(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer,
                                           ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As Boolean
            ' The card must belong to the company and plan and be active and not blocked.
            If Not Tarjeta_Plan(pEmp_Id, pPlan_Id, pTarjeta) Then Return False
            Dim Porcentajes As New Dictionary(Of String, Double)
            ' Percentages are keyed by Liga_Id, and a repeated key keeps the last value. Val takes
            ' the leading number of the value, so one that does not start with a number counts as
            ' 0.
            Dim Articulos As List(Of TRegListaPlan) = New TListaPlan(_Transaccion.Conexion).ArticulosPlan_Lista(pEmp_Id, pPlan_Id)
            ' With no plan articles, every product's bonus is 0.
            If Articulos IsNot Nothing Then
                For Each Articulo As TRegListaPlan In Articulos
                    Porcentajes(Articulo.Liga_Id) = Val(Articulo.Monedero_Porcentaje)
                Next
            End If
            Dim Total As Double = 0
            For Each Producto As ClsProducto In pProducto
                ' Keeps the text after the first "-": "7-1234" gives "1234". With no dash, IndexOf
                ' returns -1, so the whole string is kept.
                Dim Articulo_Id As String = Producto.Articulo.Substring(Producto.Articulo.IndexOf("-") + 1)
                ' Writes the bonus onto the caller's product objects. Example: PrecioTotal 250
                ' with 4% gives 10.00. Rounding is per product, to 2 decimals, using Math.Round's
                ' default round-half-to-even.
                Producto.Bonifica = If(Porcentajes.ContainsKey(Articulo_Id), Math.Round(Producto.PrecioTotal * Porcentajes(Articulo_Id) / 100, 2), 0)
                Total += Producto.Bonifica
            Next
            ' Only prepares Mov so that Inicial holds the current balance. Nothing is written to
            ' the database. Example: balance 100 and bonus total 10 give Final 110.
            Nuevo_Mov(pEmp_Id, pTicket, "BO", pProducto)
            _Mov.Acumula = Total
            _Mov.Final = _Mov.Inicial + Total
            Return True
        End Function

        ''' <summary>
        ''' The amount cancelled is recomputed from the current plan percentages and the given
        ''' products, not read from an earlier BO movement. No balance check is made before
        ''' cancelling it.
        ''' </summary>
        Public Function Reverso_Bonifica(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pPlan_Id As Integer,
                                         ByVal pTarjeta As String, ByVal pTicket As Long, ByVal pProducto As List(Of ClsProducto)) As Boolean
            If Not Consulta_Descuento(pEmp_Id, pSuc_Id, pCaja_Id, pPlan_Id, pTarjeta, pTicket, pProducto) Then Return False
            Return Movimiento(pEmp_Id, pSuc_Id, pCaja_Id, pTicket, "", 0, _Mov.Acumula, _Cols.Usuario_Id, "RB", pProducto)
        End Function

        ''' <summary>
        ''' Pays pMonto from the balance of an active card of the plan; the balance must cover it.
        ''' </summary>
        Public Function Pago(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pPlan_Id As Integer,
                             ByVal pTarjeta As String, ByVal pReferencia As String, ByVal pMonto As Double, ByVal pUsuario As Integer, ByVal pOrigen As String) As Boolean
            ' Zero and negative amounts are rejected before the card is read.
            If pMonto <= 0 Then
                _MsgError = "El monto del pago debe ser mayor a cero."
                Return False
            End If
            If Not Tarjeta_Plan(pEmp_Id, pPlan_Id, pTarjeta) Then Return False
            ' The balance is kept as text in Col, so Val converts it. Example: balance "30" and an
            ' amount of 45 gives "Saldo insuficiente".
            If Val(_Cols.Saldo) < pMonto Then
                _MsgError = "Saldo insuficiente."
                Return False
            End If
            ' pOrigen is stored as given. Movimiento stamps the last-purchase date only for PA or
            ' OC.
            Return Movimiento(pEmp_Id, pSuc_Id, pCaja_Id, pTicket, pReferencia, 0, pMonto, pUsuario, pOrigen)
        End Function

        ''' <summary>
        ''' Returns to the card a payment made on ticket pTicket.
        ''' </summary>
        Public Function Reverso_Pago(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pPlan_Id As Integer,
                                     ByVal pTarjeta As String, ByVal pReferencia As String, ByVal pMonto As Double, ByVal pUsuario As Integer) As Boolean
            ' Reverses only against payments recorded with origin PA on this card and ticket.
            If Not Tarjeta_Plan(pEmp_Id, pPlan_Id, pTarjeta) Then Return False
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            ' Adds up every PA payment on the ticket. Example: payments of 30 and 20 give 50, so
            ' reversing 40 passes and reversing 60 fails.
            MQuery.Selected(New TSum(New TField("A", "Mov_Cancela"), "Pagado"))
            MQuery.From(New TFrom("Monedero_Tarjetas_Mov", "A", True))
            MQuery.Where(New TField("A", "MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(pTarjeta))
            MQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pTicket))
            MQuery.Where(New TField("A", "Mov_Origen"), OperadoresFiltros.Igual, New TValue("PA"))
            ' SUM over no rows comes back as DBNull, which is read as "no payment". OrElse stops
            ' before Rows(0) is read when Open fails, and a query error gets the same message.
            If Not MQuery.Open OrElse IsDBNull(MQuery.Data.Rows(0)("Pagado")) OrElse MQuery.Data.Rows(0)("Pagado") < pMonto Then
                _MsgError = "No existe el pago a reversar."
                Return False
            End If
            Return Movimiento(pEmp_Id, pSuc_Id, pCaja_Id, pTicket, pReferencia, pMonto, 0, pUsuario, "RP")
        End Function

        ''' <summary>
        ''' Reads every card of the company and plan, ordered by card number, without touching Col.
        ''' On a query error it returns an empty list and sets the message.
        ''' </summary>
        Public Function Lista_x_Monedero(ByVal pEmp_Id As Integer, ByVal pMonedero_Id As Integer) As List(Of TRegMonederoTarjetaPlanLealtad)
            Dim MReturn As New List(Of TRegMonederoTarjetaPlanLealtad)
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TField("A", "*"))
            MQuery.From(New TFrom("Monedero_Tarjetas", "A", True))
            MQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            MQuery.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(pMonedero_Id))
            MQuery.OrdenBy(New TField("A", "MonederoTarj_Id"), TipoOrden.Ascendente)
            If MQuery.Open Then
                For Each MRow As DataRow In MQuery.Data.Rows
                    MReturn.Add(Fila(MRow))
                Next
            Else
                _MsgError = MQuery.MSG_Error
            End If
            Return MReturn
        End Function

        ''' <summary>
        ''' Resets the cards one by one with origin RE and stops at the first failure. Cards reset
        ''' before the failure stay reset.
        ''' </summary>
        Public Function ReiniciarTarjetas(ByVal pEmp_Id As Integer, ByVal pMonedero_Id As Integer, ByVal pListaTarjeta As List(Of String), ByVal pUsuario As Integer) As Boolean
            For Each Tarjeta As String In pListaTarjeta
                If Not Reinicio(pEmp_Id, pMonedero_Id, Tarjeta, pUsuario, "RE") Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Each card must be in the origin plan and active and not blocked, or the transfer stops
        ''' there. Cards already moved stay in the destination plan.
        ''' </summary>
        Public Function TrasladarTarjetas(ByVal pEmp_Id As Integer, ByVal pMonedero_Origen_Id As Integer, ByVal pMonedero_Destino_Id As Integer, ByVal pListaTarjeta As List(Of String)) As Boolean
            For Each Tarjeta As String In pListaTarjeta
                If Not Tarjeta_Plan(pEmp_Id, pMonedero_Origen_Id, Tarjeta) Then Return False
                Dim MQuery As New TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Monedero_Tarjetas"
                MQuery.SetValue("Monedero_Id", New TValue(pMonedero_Destino_Id))
                MQuery.SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
                ' The update matches the card number only. The balance moves with the card and no
                ' movement row is written.
                MQuery.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(Tarjeta))
                If Not MQuery.Execute Then
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Takes the whole balance of the card to zero, recorded as a movement of origin pOrigen.
        ''' </summary>
        Public Function Reinicio(ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, ByVal pUsuario As Integer, ByVal pOrigen As String) As Boolean
            ' pActiva False lets inactive or blocked cards be reset.
            If Not Tarjeta_Plan(pEmp_Id, pPlan_Id, pTarjeta, False) Then Return False
            ' Cancels exactly the current balance, so Final is always 0. Example: balance 75 gives
            ' Cancela 75. A balance of -5 gives Cancela -5.
            Return Movimiento(pEmp_Id, 0, 0, 0, "", 0, Val(_Cols.Saldo), pUsuario, pOrigen)
        End Function

        Private Function Activa() As Boolean
            ' The active flag is checked first, so a card that is both inactive and blocked
            ' reports "no esta activa".
            If Not _Cols.Activa Then
                _MsgError = "La tarjeta " & _Cols.Id & " no esta activa."
                Return False
            End If
            If _Cols.Bloqueada Then
                _MsgError = "La tarjeta " & _Cols.Id & " esta bloqueada."
                Return False
            End If
            Return True
        End Function

        Private Function Tarjeta_Plan(ByVal pEmp_Id As Integer, ByVal pPlan_Id As Integer, ByVal pTarjeta As String, Optional ByVal pActiva As Boolean = True) As Boolean
            _Cols.Id = pTarjeta
            If Not ListKey() Then Return False
            ' The loaded row must match both the company and the plan.
            If _Cols.Emp_Id <> pEmp_Id OrElse _Cols.Monedero_Id <> pPlan_Id Then
                _MsgError = "La tarjeta " & pTarjeta & " no pertenece al plan."
                Return False
            End If
            ' With pActiva False, OrElse skips the active and blocked check.
            Return Not pActiva OrElse Activa()
        End Function

        ''' <summary>
        ''' Reads the balance and name from Col, so the card must be loaded before this is called.
        ''' ListaProducto is set only when products are passed.
        ''' </summary>
        Private Sub Nuevo_Mov(ByVal pEmp_Id As Integer, ByVal pTicket As Long, ByVal pOrigen As String, Optional ByVal pProducto As List(Of ClsProducto) = Nothing)
            _Mov = New TRegMonederoTarjetasMov
            _Mov.Emp_Id = pEmp_Id
            _Mov.MonederoTarj_Id = _Cols.Id
            _Mov.Fecha = Now
            _Mov.Transaccion = pTicket
            _Mov.Origen = pOrigen
            _Mov.Inicial = Val(_Cols.Saldo)
            _Mov.Cliente = _Cols.Nombre
            If pProducto IsNot Nothing Then _Mov.ListaProducto = pProducto
        End Sub

        ''' <summary>
        ''' Records the movement on the card in Col and leaves its new balance in the card.
        ''' </summary>
        Private Function Movimiento(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pTicket As Long, ByVal pReferencia As String,
                                    ByVal pAcumula As Double, ByVal pCancela As Double, ByVal pUsuario As Integer, ByVal pOrigen As String,
                                    Optional ByVal pProducto As List(Of ClsProducto) = Nothing) As Boolean
            Try
                ' The card in Col is the one moved. Every caller loads it first through
                ' Tarjeta_Plan or Consulta_GifsCard.
                Nuevo_Mov(pEmp_Id, pTicket, pOrigen, pProducto)
                _Mov.Referencia = pReferencia
                _Mov.Acumula = pAcumula
                _Mov.Cancela = pCancela
                ' Example: Inicial 100, Acumula 0 and Cancela 30 give Final 70.
                _Mov.Final = _Mov.Inicial + pAcumula - pCancela

                Dim Ins As New TInsert(_Transaccion.Conexion)
                Ins.Table = "Monedero_Tarjetas_Mov"
                Ins.Into("Emp_Id", New TValue(pEmp_Id))
                ' The plan id comes from the loaded card, not from the caller.
                Ins.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                Ins.Into("MonederoTarj_Id", New TValue(_Cols.Id))
                Ins.Into("Suc_Id", New TValue(pSuc_Id))
                Ins.Into("Caja_Id", New TValue(pCaja_Id))
                Ins.Into("Factura_Id", New TValue(pTicket))
                Ins.Into("Mov_Referencia", New TValue(pReferencia))
                Ins.Into("Mov_Fecha", New TValue(_Mov.Fecha))
                ' The movement date is also stored as the invoice date.
                Ins.Into("Factura_Fecha", New TValue(_Mov.Fecha))
                Ins.Into("Mov_Inicial", New TValue(_Mov.Inicial))
                Ins.Into("Mov_Acumula", New TValue(pAcumula))
                Ins.Into("Mov_Cancela", New TValue(pCancela))
                Ins.Into("Mov_Final", New TValue(_Mov.Final))
                Ins.Into("Mov_Origen", New TValue(pOrigen))
                Ins.Into("Usuario_Id", New TValue(pUsuario))
                If Not Ins.Execute Then
                    Metodos.Save_Msg(Me, Ins.MSG_Error, "Movimiento")
                    _MsgError = Ins.MSG_Error
                    Return False
                End If
                ' Consecutivo is the table's identity: the movement just written is the last one.
                _Mov.Consecutivo = GetNext_Identity() - 1
                ' Pads to six digits, so 42 becomes "000042". Longer numbers print in full.
                _Mov.Autorizacion = Format(_Mov.Consecutivo, "000000")

                ' Writing the new balance to the card after the movement row keeps
                ' MonederoTarj_Saldo equal to that row's Mov_Final.
                Dim Upd As New TUpdate(_Transaccion.Conexion)
                Upd.Table = "Monedero_Tarjetas"
                Upd.SetValue("MonederoTarj_Saldo", New TValue(_Mov.Final))
                ' Only payments (PA, OC) stamp the last-purchase date, and only top-ups (RG) stamp
                ' the last-recharge date.
                If pOrigen = "PA" OrElse pOrigen = "OC" Then Upd.SetValue("MonederoTarj_UltCompra", New TValue(_Mov.Fecha))
                If pOrigen = "RG" Then Upd.SetValue("MonederoTarj_Ult_Recarga", New TValue(_Mov.Fecha))
                Upd.SetValue("Monedero_Tarj_Fec_Actualizacion", New TValue(Now))
                Upd.Where(New TField("MonederoTarj_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If Not Upd.Execute Then
                    Metodos.Save_Msg(Me, Upd.MSG_Error, "Movimiento")
                    _MsgError = Upd.MSG_Error
                    Return False
                End If
                ' Keeps Col in step with the database so callers can read the new balance without
                ' a reload.
                _Cols.Saldo = CStr(_Mov.Final)
                Return True
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Id, Emp_Id and Monedero_Id are read without a null check. Every other nullable column is
        ''' set only when present, otherwise it keeps the value from Initialize. Saldo is stored as
        ''' text.
        ''' </summary>
        Private Function Fila(ByVal MRow As DataRow) As TRegMonederoTarjetaPlanLealtad
            Dim Reg As New TRegMonederoTarjetaPlanLealtad
            Reg.Initialize()
            Reg.Id = MRow("MonederoTarj_Id")
            Reg.Emp_Id = MRow("Emp_Id")
            Reg.Monedero_Id = MRow("Monedero_Id")
            If Not IsDBNull(MRow("MonederoTarj_Padre")) Then Reg.Padre = MRow("MonederoTarj_Padre")
            If Not IsDBNull(MRow("MonederoTarj_Nombre")) Then Reg.Nombre = MRow("MonederoTarj_Nombre")
            If Not IsDBNull(MRow("MonederoTarj_Saldo")) Then Reg.Saldo = CStr(MRow("MonederoTarj_Saldo"))
            If Not IsDBNull(MRow("MonederoTarj_Activa")) Then Reg.Activa = MRow("MonederoTarj_Activa")
            If Not IsDBNull(MRow("MonederoTarj_Bloqueada")) Then Reg.Bloqueada = MRow("MonederoTarj_Bloqueada")
            If Not IsDBNull(MRow("MonederoTarj_Ingreso")) Then Reg.Ingreso = MRow("MonederoTarj_Ingreso")
            If Not IsDBNull(MRow("MonederoTarj_Activacion")) Then Reg.Activacion = MRow("MonederoTarj_Activacion")
            If Not IsDBNull(MRow("MonederoTarj_UltCompra")) Then Reg.Ultima_Compra = MRow("MonederoTarj_UltCompra")
            If Not IsDBNull(MRow("MonederoTarj_Ult_Recarga")) Then Reg.Ultima_Recarga = MRow("MonederoTarj_Ult_Recarga")
            If Not IsDBNull(MRow("MonederoTarj_Categoria")) Then Reg.Categoria = MRow("MonederoTarj_Categoria")
            If Not IsDBNull(MRow("MonederoTarj_Descripcion")) Then Reg.Descripcion = MRow("MonederoTarj_Descripcion")
            If Not IsDBNull(MRow("MonederoTarj_Usuario_Id")) Then Reg.Usuario_Id = MRow("MonederoTarj_Usuario_Id")
            If Not IsDBNull(MRow("Monedero_Tarj_Fec_Actualizacion")) Then Reg.Fec_Actualizacion = MRow("Monedero_Tarj_Fec_Actualizacion")
            Return Reg
        End Function

        Protected Overrides Sub Record_Load()
            ' Replaces Col with a new record built from the single loaded row.
            _Cols = Fila(_Data.Tables(0).Rows(0))
        End Sub

        ''' <summary>
        ''' Returns MAX(Consecutivo)+1 over movements of every company and card, or 1 for an empty
        ''' table. Movimiento subtracts 1 to get the row it just inserted. A query failure throws,
        ''' and Movimiento's Try catches it.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            Dim MQuery As New TQuery(_Transaccion.Conexion)
            MQuery.Selected(New TMax(New TField("A", "Consecutivo"), "Maximo"))
            MQuery.From(New TFrom("Monedero_Tarjetas_Mov", "A", True))
            If Not MQuery.Open Then Throw New Exception(MQuery.MSG_Error)
            If Not IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then Return MQuery.Data.Rows(0)("Maximo") + 1
            Return 1
        End Function
    End Class
End Namespace
