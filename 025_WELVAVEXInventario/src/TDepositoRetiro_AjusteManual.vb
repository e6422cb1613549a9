' Records a manual deposit or withdrawal adjustment in the Deposito_AjusteManual table and loads
' one back into the shared TRegDepositoAjusteManual record exposed through Col. Insert first asks
' GetNext_Identity for the next Ajuste_Id within the record's company and branch. It then looks up
' the currency exchange differential for the current moment and writes the row with the current
' date and time. Record_Load copies the first row of the base class's loaded data into the same
' record, so Col holds whichever adjustment was last inserted or loaded.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES.Metodos


Public Class TDepositoRetiro_AjusteManual
    Inherits TManagerTable
    ''' <summary>
    ''' The single record shared by Insert, Record_Load and GetNext_Identity; replacing it through
    ''' Col changes what all three read and write.
    ''' </summary>
    Private _Cols As New TRegDepositoAjusteManual
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegDepositoAjusteManual
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegDepositoAjusteManual)
            _Cols = Value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try

            ' Emp_Id and Suc_Id must already be set on Col, because GetNext_Identity filters on
            ' them; the new id is stored back into the record, so callers can read it after a
            ' successful insert.
            _Cols.Ajuste_Id = GetNext_Identity()

            Dim pSql As New TInsert(_Transaccion.Conexion)

            ' The differential is taken for the adjustment's company and currency at Now, the same
            ' moment family as the Ajuste_Fecha written below, and is stored as Moneda_Cambio.
            Dim vCambio As Double = (New TMonedaCambio(_Transaccion.Conexion)).Devuelve_Diferencial(_Cols.Emp_Id, Now, _Cols.Moneda_id)

            With pSql
                .Table = "Deposito_AjusteManual"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Ajuste_id", New TValue(_Cols.Ajuste_Id))
                .Into("Ajuste_Tipo", New TValue(_Cols.Tipo))
                ' The date is always the server clock at insert time; any Fecha value already on
                ' Col is not written.
                .Into("Ajuste_Fecha", New TValue(Now))
                .Into("Ajuste_Total", New TValue(_Cols.Total))
                .Into("Ajuste_Descripcion", New TValue(_Cols.Descripcion))
                .Into("Banco_Id", New TValue(_Cols.Banco_Id))
                .Into("Tarjeta_id", New TValue(_Cols.Tarjeta_id))
                .Into("Ajuste_Numero", New TValue(_Cols.Numero))
                .Into("Ajuste_Cuenta", New TValue(_Cols.Cuenta))
                .Into("Usuario_id", New TValue(_Cols.Usuario_id))
                .Into("Moneda_id", New TValue(_Cols.Moneda_id))
                .Into("Autorizador_id", New TValue(_Cols.Autorizador_id))
                .Into("Moneda_Cambio", New TValue(vCambio))

                ' On success the insert builder is cleared; on failure its error is both logged
                ' and kept in _MsgError before returning False.
                If pSql.Execute = True Then
                    pSql.Clear()
                Else
                    Save_Msg(Me, pSql.MSG_Error, "Insert")
                    _MsgError = pSql.MSG_Error
                    Return False
                End If

            End With

            Return True



        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function
    Protected Overrides Sub Record_Load()
        ' Initialize runs before the copy so the record starts from its defaults; the row must
        ' exist, since Rows(0) on an empty table throws.
        _Cols.Initialize()
        With MyBase._Data.Tables(0).Rows(0)

            ' Consecutivo, Estado and Deposito_id are read here although Insert never writes them.
            _Cols.Consecutivo = .Item("Consecutivo")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Ajuste_Id = .Item("Ajuste_Id")
            _Cols.Tipo = .Item("Ajuste_Tipo")
            _Cols.Fecha = .Item("Ajuste_Fecha")
            _Cols.Total = .Item("Ajuste_Total")
            _Cols.Descripcion = .Item("Ajuste_Descripcion")
            _Cols.Banco_Id = .Item("Banco_id")
            _Cols.Tarjeta_id = .Item("Tarjeta_id")
            _Cols.Numero = .Item("Ajuste_Numero")
            _Cols.Cuenta = .Item("Ajuste_Cuenta")
            _Cols.Estado = .Item("Ajuste_Estado")
            _Cols.Deposito_id = .Item("Deposito_id")
            _Cols.Autorizador_id = .Item("Autorizador_id")
            _Cols.Usuario_id = .Item("Usuario_id")
            _Cols.Moneda_id = .Item("Moneda_id")
        End With
    End Sub
    ''' <summary>
    ''' Ids are numbered per company and branch: the highest existing Ajuste_Id for that pair plus
    ''' one, e.g. a maximum of 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pSql As New TQuery(_Transaccion.Conexion)
        pSql.Selected(New TMax(New TField("A", "Ajuste_Id"), "Maximo"))
        pSql.From(New TFrom("Deposito_AjusteManual", "A", True))
        pSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        pSql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        If pSql.Open = True Then
            ' With no rows for the company and branch, MAX yields DBNull, so numbering starts at
            ' 1.
            If IsDBNull(pSql.Data.Rows(0)("Maximo")) = True Then
                Return 1
            Else
                Return pSql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(pSql.MSG_Error)
        End If
    End Function

End Class
