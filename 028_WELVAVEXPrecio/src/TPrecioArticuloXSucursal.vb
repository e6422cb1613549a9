' Reads and writes rows of Precio_Articulo_x_Sucursal, which hold an article's six prices, costs,
' maximum price and six policy values per company and branch, each with an _Actual counterpart.
' The row in memory is the TRegPrecioArticuloXSucursal exposed as Col. Insert, Modify and Remove
' send its values to the table. ListKey takes the key from Col, runs a query joined with
' Articulo_info and loads the first row back into Col through Record_Load. List and the
' stored-procedure wrappers Consultar and Listar leave their results in the inherited _Data, while
' Estado, Autorizar and Rechazar only report whether their procedure ran.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' One instance holds one current record in Col and a result DataSet in _Data. Which of the two a
''' call fills depends on the method: ListKey fills both, while List, Consultar and Listar leave
''' their rows in _Data.
''' </summary>
Public Class TPrecioArticuloXSucursal
    Inherits TManagerTable

#Region " Constructores"
    ''' <summary>
    ''' The connection goes only to the base class. Every data method here builds its command on
    ''' Me._Transaccion.Conexion, which comes from the base, not on pConexion directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region " Propiedades"
    ''' <summary>
    ''' _Cols is created with the object, so Col has a value before any load. Insert, Modify, Remove
    ''' and ListKey all read their values or key from whichever record object Col holds at call
    ''' time.
    ''' </summary>
    Private _Cols As New TRegPrecioArticuloXSucursal()
    Private _Empresa As Integer
    Private _Sucursales As String
    Private _Casa As Integer
    Private _Articulo As String

    ''' <summary>
    ''' The setter replaces the whole record object rather than copying fields into it. A record
    ''' assigned here is what the next Insert, Modify, Remove or ListKey uses.
    ''' </summary>
    Public Property Col As TRegPrecioArticuloXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPrecioArticuloXSucursal)
            _Cols = Value
        End Set
    End Property

#End Region

#Region " Métodos Generador "
#Region " Metodos Protegidos "
    ''' <summary>
    ''' Fills Col from the first row of the first table in _Data. ListKey places its query result
    ''' there just before calling this. If the join returns more than one row, only the first is
    ''' loaded.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs before the copy, so Col starts from its reset state and not from values
        ' left by the previous record.
        _Cols.Initialize()
        Dim odr As DataRow = _Data.Tables(0).Rows(0)

        ' CType does not map DBNull to a default. A NULL in any of these columns raises an
        ' exception here, which ListKey's Catch turns into a False result with the message in
        ' _MsgError.
        _Cols.Emp_Id = CType(odr("Emp_Id"), Integer)
        _Cols.Suc_Id = CType(odr("Suc_Id"), Integer)
        _Cols.Articulo_Id = CType(odr("Articulo_Id"), String)
        _Cols.PAxS_Precio1 = CType(odr("PAxS_Precio1"), Decimal)
        _Cols.PAxS_Precio2 = CType(odr("PAxS_Precio2"), Decimal)
        _Cols.PAxS_Precio3 = CType(odr("PAxS_Precio3"), Decimal)
        _Cols.PAxS_Precio4 = CType(odr("PAxS_Precio4"), Decimal)
        _Cols.PAxS_Precio5 = CType(odr("PAxS_Precio5"), Decimal)
        _Cols.PAxS_Precio6 = CType(odr("PAxS_Precio6"), Decimal)
        _Cols.PAxS_Precio1_Actual = CType(odr("PAxS_Precio1_Actual"), Decimal)
        _Cols.PAxS_Precio2_Actual = CType(odr("PAxS_Precio2_Actual"), Decimal)
        _Cols.PAxS_Precio3_Actual = CType(odr("PAxS_Precio3_Actual"), Decimal)
        _Cols.PAxS_Precio4_Actual = CType(odr("PAxS_Precio4_Actual"), Decimal)
        _Cols.PAxS_Precio5_Actual = CType(odr("PAxS_Precio5_Actual"), Decimal)
        _Cols.PAxS_Precio6_Actual = CType(odr("PAxS_Precio6_Actual"), Decimal)
        _Cols.PAxS_Precio1_Estado = CType(odr("PAxS_Precio1_Estado"), String)
        _Cols.PAxS_Precio2_Estado = CType(odr("PAxS_Precio2_Estado"), String)
        _Cols.PAxS_Precio3_Estado = CType(odr("PAxS_Precio3_Estado"), String)
        _Cols.PAxS_Precio4_Estado = CType(odr("PAxS_Precio4_Estado"), String)
        _Cols.PAxS_Precio5_Estado = CType(odr("PAxS_Precio5_Estado"), String)
        _Cols.PAxS_Precio6_Estado = CType(odr("PAxS_Precio6_Estado"), String)
        _Cols.PAxS_Estado = CType(odr("PAxS_Estado"), String)
        _Cols.PAxS_CostoNeto = CType(odr("PAxS_CostoNeto"), Decimal)
        _Cols.PAxS_CostoBruto = CType(odr("PAxS_CostoBruto"), Decimal)
        _Cols.PAxS_PrecioMaximo = CType(odr("PAxS_PrecioMaximo"), Decimal)
        _Cols.PAxS_CostoNeto_Actual = CType(odr("PAxS_CostoNeto_Actual"), Decimal)
        _Cols.PAxS_CostoBruto_Actual = CType(odr("PAxS_CostoBruto_Actual"), Decimal)
        _Cols.PAxS_PrecioMaximo_Actual = CType(odr("PAxS_PrecioMaximo_Actual"), Decimal)
        _Cols.PAxS_Fecha_Calculo = CType(odr("PAxS_Fecha_Calculo"), Date)
        _Cols.PAxS_Politica_Precio1 = CType(odr("PAxS_Politica_Precio1"), Decimal)
        _Cols.PAxS_Politica_Precio2 = CType(odr("PAxS_Politica_Precio2"), Decimal)
        _Cols.PAxS_Politica_Precio3 = CType(odr("PAxS_Politica_Precio3"), Decimal)
        _Cols.PAxS_Politica_Precio4 = CType(odr("PAxS_Politica_Precio4"), Decimal)
        _Cols.PAxS_Politica_Precio5 = CType(odr("PAxS_Politica_Precio5"), Decimal)
        _Cols.PAxS_Politica_Precio6 = CType(odr("PAxS_Politica_Precio6"), Decimal)
        _Cols.PAxS_Politica_Precio1_Actual = CType(odr("PAxS_Politica_Precio1_Actual"), Decimal)
        _Cols.PAxS_Politica_Precio2_Actual = CType(odr("PAxS_Politica_Precio2_Actual"), Decimal)
        _Cols.PAxS_Politica_Precio3_Actual = CType(odr("PAxS_Politica_Precio3_Actual"), Decimal)
        _Cols.PAxS_Politica_Precio4_Actual = CType(odr("PAxS_Politica_Precio4_Actual"), Decimal)
        _Cols.PAxS_Politica_Precio5_Actual = CType(odr("PAxS_Politica_Precio5_Actual"), Decimal)
        _Cols.PAxS_Politica_Precio6_Actual = CType(odr("PAxS_Politica_Precio6_Actual"), Decimal)
        _Cols.PAxS_MensajeError = CType(odr("PAxS_MensajeError"), String)
        ' Only the local reference is released. The row stays in _Data.
        odr = Nothing

    End Sub

    ''' <summary>
    ''' Always returns 1. Insert writes Emp_Id, Suc_Id and Articulo_Id straight from Col, so no
    ''' generated number enters the row, and the caller must set all three key fields before
    ''' inserting.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
#End Region

#Region " Otros Métodos "
    ''' <summary>
    ''' Builds one INSERT from the current values in Col. The result is True only when
    ''' TInsert.Execute succeeds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The command uses the transaction's connection, so the insert commits or rolls back
            ' with whatever else that transaction carries.
            Dim oInsert As New TInsert(Me._Transaccion.Conexion)
            oInsert.Table = "Precio_Articulo_x_Sucursal"
            ' Column names are passed as text, so each must match the table exactly. The order of
            ' the Into calls follows no column order, and a call may be moved without changing the
            ' row written.
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            oInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oInsert.Into("PAxS_Precio1", New TValue(_Cols.PAxS_Precio1))
            oInsert.Into("PAxS_Precio1_Actual", New TValue(_Cols.PAxS_Precio1_Actual))
            oInsert.Into("PAxS_Precio2", New TValue(_Cols.PAxS_Precio2))
            oInsert.Into("PAxS_Precio3", New TValue(_Cols.PAxS_Precio3))
            oInsert.Into("PAxS_Precio4", New TValue(_Cols.PAxS_Precio4))
            oInsert.Into("PAxS_Precio5", New TValue(_Cols.PAxS_Precio5))
            oInsert.Into("PAxS_Precio6", New TValue(_Cols.PAxS_Precio6))
            oInsert.Into("PAxS_Precio2_Actual", New TValue(_Cols.PAxS_Precio2_Actual))
            oInsert.Into("PAxS_Precio3_Actual", New TValue(_Cols.PAxS_Precio3_Actual))
            oInsert.Into("PAxS_Precio4_Actual", New TValue(_Cols.PAxS_Precio4_Actual))
            oInsert.Into("PAxS_Precio5_Actual", New TValue(_Cols.PAxS_Precio5_Actual))
            oInsert.Into("PAxS_Precio6_Actual", New TValue(_Cols.PAxS_Precio6_Actual))
            oInsert.Into("PAxS_Estado", New TValue(_Cols.PAxS_Estado))
            oInsert.Into("PAxS_CostoNeto", New TValue(_Cols.PAxS_CostoNeto))
            oInsert.Into("PAxS_CostoBruto", New TValue(_Cols.PAxS_CostoBruto))
            oInsert.Into("PAxS_PrecioMaximo", New TValue(_Cols.PAxS_PrecioMaximo))
            oInsert.Into("PAxS_CostoNeto_Actual", New TValue(_Cols.PAxS_CostoNeto_Actual))
            oInsert.Into("PAxS_CostoBruto_Actual", New TValue(_Cols.PAxS_CostoBruto_Actual))
            oInsert.Into("PAxS_PrecioMaximo_Actual", New TValue(_Cols.PAxS_PrecioMaximo_Actual))
            oInsert.Into("PAxS_Fecha_Calculo", New TValue(_Cols.PAxS_Fecha_Calculo))
            oInsert.Into("PAxS_Politica_Precio1", New TValue(_Cols.PAxS_Politica_Precio1))
            oInsert.Into("PAxS_Politica_Precio2", New TValue(_Cols.PAxS_Politica_Precio2))
            oInsert.Into("PAxS_Politica_Precio3", New TValue(_Cols.PAxS_Politica_Precio3))
            oInsert.Into("PAxS_Politica_Precio4", New TValue(_Cols.PAxS_Politica_Precio4))
            oInsert.Into("PAxS_Politica_Precio5", New TValue(_Cols.PAxS_Politica_Precio5))
            oInsert.Into("PAxS_Politica_Precio6", New TValue(_Cols.PAxS_Politica_Precio6))
            oInsert.Into("PAxS_Politica_Precio1_Actual", New TValue(_Cols.PAxS_Politica_Precio1_Actual))
            oInsert.Into("PAxS_Politica_Precio2_Actual", New TValue(_Cols.PAxS_Politica_Precio2_Actual))
            oInsert.Into("PAxS_Politica_Precio3_Actual", New TValue(_Cols.PAxS_Politica_Precio3_Actual))
            oInsert.Into("PAxS_Politica_Precio4_Actual", New TValue(_Cols.PAxS_Politica_Precio4_Actual))
            oInsert.Into("PAxS_Politica_Precio5_Actual", New TValue(_Cols.PAxS_Politica_Precio5_Actual))
            oInsert.Into("PAxS_Politica_Precio6_Actual", New TValue(_Cols.PAxS_Politica_Precio6_Actual))
            oInsert.Into("PAxS_MensajeError", New TValue(_Cols.PAxS_MensajeError))

            ' A False from Execute is a reported failure rather than an exception. Its message is
            ' logged under the method name "Insert" and copied to _MsgError so the caller can show
            ' it.
            If oInsert.Execute Then
                Return True
            Else
                Call Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' An exception takes the same route as a failed Execute but is logged with ex.Source
            ' instead of the method name. In both cases the method returns False and never
            ' rethrows.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every non-key column of Col back to the row chosen by the three key columns. Emp_Id,
    ''' Suc_Id and Articulo_Id are never in the SET list, so this method cannot change an existing
    ''' row's key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' The local name Update is just a variable holding the TUpdate builder. It is not the
            ' VB keyword.
            Dim Update As New TUpdate(Me._Transaccion.Conexion)
            Update.Table = "Precio_Articulo_x_Sucursal"
            Update.SetValue("PAxS_Precio1", New TValue(_Cols.PAxS_Precio1))
            Update.SetValue("PAxS_Precio2", New TValue(_Cols.PAxS_Precio2))
            Update.SetValue("PAxS_Precio3", New TValue(_Cols.PAxS_Precio3))
            Update.SetValue("PAxS_Precio4", New TValue(_Cols.PAxS_Precio4))
            Update.SetValue("PAxS_Precio5", New TValue(_Cols.PAxS_Precio5))
            Update.SetValue("PAxS_Precio6", New TValue(_Cols.PAxS_Precio6))
            Update.SetValue("PAxS_Precio1_Actual", New TValue(_Cols.PAxS_Precio1_Actual))
            Update.SetValue("PAxS_Precio2_Actual", New TValue(_Cols.PAxS_Precio2_Actual))
            Update.SetValue("PAxS_Precio3_Actual", New TValue(_Cols.PAxS_Precio3_Actual))
            Update.SetValue("PAxS_Precio4_Actual", New TValue(_Cols.PAxS_Precio4_Actual))
            Update.SetValue("PAxS_Precio5_Actual", New TValue(_Cols.PAxS_Precio5_Actual))
            Update.SetValue("PAxS_Precio6_Actual", New TValue(_Cols.PAxS_Precio6_Actual))
            Update.SetValue("PAxS_Estado", New TValue(_Cols.PAxS_Estado))
            Update.SetValue("PAxS_CostoNeto", New TValue(_Cols.PAxS_CostoNeto))
            Update.SetValue("PAxS_CostoBruto", New TValue(_Cols.PAxS_CostoBruto))
            Update.SetValue("PAxS_PrecioMaximo", New TValue(_Cols.PAxS_PrecioMaximo))
            Update.SetValue("PAxS_CostoNeto_Actual", New TValue(_Cols.PAxS_CostoNeto_Actual))
            Update.SetValue("PAxS_CostoBruto_Actual", New TValue(_Cols.PAxS_CostoBruto_Actual))
            Update.SetValue("PAxS_PrecioMaximo_Actual", New TValue(_Cols.PAxS_PrecioMaximo_Actual))
            Update.SetValue("PAxS_Fecha_Calculo", New TValue(_Cols.PAxS_Fecha_Calculo))
            Update.SetValue("PAxS_Politica_Precio1", New TValue(_Cols.PAxS_Politica_Precio1))
            Update.SetValue("PAxS_Politica_Precio2", New TValue(_Cols.PAxS_Politica_Precio2))
            Update.SetValue("PAxS_Politica_Precio3", New TValue(_Cols.PAxS_Politica_Precio3))
            Update.SetValue("PAxS_Politica_Precio4", New TValue(_Cols.PAxS_Politica_Precio4))
            Update.SetValue("PAxS_Politica_Precio5", New TValue(_Cols.PAxS_Politica_Precio5))
            Update.SetValue("PAxS_Politica_Precio6", New TValue(_Cols.PAxS_Politica_Precio6))
            Update.SetValue("PAxS_Politica_Precio1_Actual", New TValue(_Cols.PAxS_Politica_Precio1_Actual))
            Update.SetValue("PAxS_Politica_Precio2_Actual", New TValue(_Cols.PAxS_Politica_Precio2_Actual))
            Update.SetValue("PAxS_Politica_Precio3_Actual", New TValue(_Cols.PAxS_Politica_Precio3_Actual))
            Update.SetValue("PAxS_Politica_Precio4_Actual", New TValue(_Cols.PAxS_Politica_Precio4_Actual))
            Update.SetValue("PAxS_Politica_Precio5_Actual", New TValue(_Cols.PAxS_Politica_Precio5_Actual))
            Update.SetValue("PAxS_Politica_Precio6_Actual", New TValue(_Cols.PAxS_Politica_Precio6_Actual))
            Update.SetValue("PAxS_MensajeError", New TValue(_Cols.PAxS_MensajeError))

            ' These three filters pick the row to change. With Col.Emp_Id = 1, Suc_Id = 3 and
            ' Articulo_Id = "A100", only the row with that company, branch and article is written.
            ' A key that matches no row still leaves the outcome to Execute.
            Update.Where(New TField("Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Suc_Id"), Nothing, New TValue(_Cols.Suc_Id))
            Update.Where(New TField("Articulo_Id"), Nothing, New TValue(_Cols.Articulo_Id))
            If Update.Execute Then
                Return True
            Else
                ' Failures are logged under "Modify" and copied to _MsgError, the same as in
                ' Insert.
                Call Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose three key columns match Col. Only the key fields of Col matter here;
    ''' the price and cost fields are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(Me._Transaccion.Conexion)
            Delete.Table = "Precio_Articulo_x_Sucursal"

            ' All three key parts are required in the filter. Dropping one would widen the delete
            ' to every article, branch or company sharing the remaining values.
            Delete.Where(New TField("Emp_Id"), Nothing, New TValue(_Cols.Emp_Id))
            Delete.Where(New TField("Suc_Id"), Nothing, New TValue(_Cols.Suc_Id))
            Delete.Where(New TField("Articulo_Id"), Nothing, New TValue(_Cols.Articulo_Id))
            ' Delete is a local TDelete builder, like Update in Modify. The result and error path
            ' follow the same pattern as Insert.
            If Delete.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single record by the key already set in Col and loads it into Col. The caller
    ''' sets Col.Emp_Id, Col.Suc_Id and Col.Articulo_Id first, then reads the loaded values from Col
    ''' when this returns True.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            ' The select list also brings back columns that Record_Load does not copy, such as
            ' Articulo_Nombre and the PrecioN_Anterior values. These stay reachable only through
            ' the table in _Data.
            Consult.Selected(New TField("A", "Emp_Id"))
            Consult.Selected(New TField("A", "Articulo_id"))
            Consult.Selected(New TField("B", "Articulo_Nombre"))
            Consult.Selected(New TField("A", "Suc_Id"))
            Consult.Selected(New TField("A", "PAxS_Precio1"))
            Consult.Selected(New TField("A", "PAxS_Precio1_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio1_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio1_Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio2"))
            Consult.Selected(New TField("A", "PAxS_Precio2_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio2_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio2_Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio3"))
            Consult.Selected(New TField("A", "PAxS_Precio3_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio3_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio3_Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio4"))
            Consult.Selected(New TField("A", "PAxS_Precio4_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio4_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio4_Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio5"))
            Consult.Selected(New TField("A", "PAxS_Precio5_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio5_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio5_Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio6"))
            Consult.Selected(New TField("A", "PAxS_Precio6_Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio6_Anterior"))
            Consult.Selected(New TField("A", "PAxS_Precio6_Estado"))
            Consult.Selected(New TField("A", "PAxS_Estado"))
            Consult.Selected(New TField("A", "PAxS_CostoNeto"))
            Consult.Selected(New TField("A", "PAxS_CostoBruto"))
            Consult.Selected(New TField("A", "PAxS_PrecioMaximo"))
            Consult.Selected(New TField("A", "PAxS_CostoNeto_Actual"))
            Consult.Selected(New TField("A", "PAxS_CostoBruto_Actual"))
            Consult.Selected(New TField("A", "PAxS_PrecioMaximo_Actual"))
            Consult.Selected(New TField("A", "PAxS_Fecha_Calculo"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio1"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio2"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio3"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio4"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio5"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio6"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio1_Actual"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio2_Actual"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio3_Actual"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio4_Actual"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio5_Actual"))
            Consult.Selected(New TField("A", "PAxS_Politica_Precio6_Actual"))
            Consult.Selected(New TField("A", "PAxS_MensajeError"))

            ' Both tables are listed in FROM. The next two Where calls compare a column of B with
            ' a column of A, so an article with no Articulo_info row for the same company returns
            ' no row.
            Consult.From(New TFrom("Precio_Articulo_x_Sucursal", "A", True))
            Consult.From(New TFrom("Articulo_info", "B", True))
            Consult.Where(New TField("B", "Emp_Id"), Nothing, New TField("A", "Emp_Id"))
            Consult.Where(New TField("B", "Articulo_Id"), Nothing, New TField("A", "Articulo_Id"))

            ' These filters take their values from Col, which is why Col must carry the key before
            ' the call.
            Consult.Where(New TField("A", "Emp_Id"), Nothing, New TValue(Me._Cols.Emp_Id))
            Consult.Where(New TField("A", "Suc_Id"), Nothing, New TValue(Me._Cols.Suc_Id))
            Consult.Where(New TField("A", "Articulo_Id"), Nothing, New TValue(Me._Cols.Articulo_Id))
            If Consult.Open Then
                ' The row test decides what Col ends up holding. With rows, _Eof becomes False and
                ' Col is loaded. With none, _Eof becomes True, _MsgError gets "No hay datos" and
                ' Col is reset, which also clears the key the caller set.
                If Consult.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs first so that Record_Load, which reads Tables(0), finds this
                    ' query's result as the first table.
                    Me.Clear()
                    _Data.Tables.Add(Consult.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' When the query itself fails, _Eof and Col keep their previous values. Only
                ' _MsgError and the log show the failure, so a caller should check the return
                ' value before trusting _Eof.
                Call Save_Msg(Me, Consult.MSG_Error, "ListKey")
                _MsgError = Consult.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the prices of one company and branch in a given state, sorted by article name. The
    ''' rows go into _Data rather than into Col. Param supplies Empresa, Sucursal and Estado, and
    ''' only those three values filter the rows.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Consult As New TQuery(Me._Transaccion.Conexion)
            ' The third TField argument renames the output column. Code reading this list must use
            ' the short names such as Id, Nombre, Precio1 or Precio1Actual, not the table column
            ' names.
            Consult.Selected(New TField("B", "Articulo_Id", "Id"))
            Consult.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            Consult.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Consult.Selected(New TField("A", "PAxS_Precio1", "Precio1"))
            Consult.Selected(New TField("A", "PAxS_Precio2", "Precio2"))
            Consult.Selected(New TField("A", "PAxS_Precio3", "Precio3"))
            Consult.Selected(New TField("A", "PAxS_Precio4", "Precio4"))
            Consult.Selected(New TField("A", "PAxS_Precio5", "Precio5"))
            Consult.Selected(New TField("A", "PAxS_Precio6", "Precio6"))
            Consult.Selected(New TField("A", "PAxS_Precio1_Actual", "Precio1Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio2_Actual", "Precio2Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio3_Actual", "Precio3Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio4_Actual", "Precio4Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio5_Actual", "Precio5Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio6_Actual", "Precio6Actual"))
            Consult.Selected(New TField("A", "PAxS_Precio1_Estado", "Precio1Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio2_Estado", "Precio2Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio3_Estado", "Precio3Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio4_Estado", "Precio4Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio5_Estado", "Precio5Estado"))
            Consult.Selected(New TField("A", "PAxS_Precio6_Estado", "Precio6Estado"))
            Consult.From(New TFrom("Precio_Articulo_X_Sucursal", "A", True))
            Consult.From(New TFrom("Articulo_Info", "B", True))
            ' The same join as in ListKey. Rows are kept only where Articulo_Info has the article
            ' for the same company.
            Consult.Where(New TField("B", "Emp_Id"), Nothing, New TField("A", "Emp_Id"))
            Consult.Where(New TField("B", "Articulo_Id"), Nothing, New TField("A", "Articulo_Id"))
            Consult.Where(New TField("A", "Emp_Id"), Nothing, New TValue(Param.Empresa))
            Consult.Where(New TField("A", "Suc_Id"), Nothing, New TValue(Param.Sucursal))
            Consult.Where(New TField("A", "PAxS_Estado"), Nothing, New TValue(Param.Estado))
            ' The list is sorted by B.Articulo_Nombre ascending.
            Consult.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)
            If Consult.Open Then
                ' An empty result still counts as success. With 0 rows, _Eof = Not (0 > 0) = True
                ' and the method returns True, so callers tell "nothing found" from "failed" by
                ' _Eof, not by the return value.
                _Eof = Not (Consult.RowCount > 0)
                Me.Clear()
                _Data.Tables.Add(Consult.Data)
                _MsgError = ""
                ' Col is reset rather than loaded. After List, Col holds no record from the
                ' result, and any key set in it beforehand is gone.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Consult.MSG_Error, "List")
                _MsgError = Consult.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the stored procedure Precio_Articulo_X_Sucursal_Consultar and returns this object's own
    ''' _Data with the procedure's result added as table "Tabla". Because _Data is returned, tables
    ''' already there, such as one from ListKey or List, come back alongside Tabla.
    ''' </summary>
    Public Function Consultar(ByVal pEmpresa As Integer, ByVal pSuc_id As Integer, ByVal pTipo_Articulo_Id As Integer, _
                              ByVal pArticulo_id As String) As DataSet
        Try

            Dim oSp As New TStoreProcedure(Me._Transaccion.Conexion)
            Dim oData As New DataSet
            'Defino el nombre del store procedure
            oSp.ResultData = True
            ' ResultData is True here, where the procedure's table is read. In Estado, Autorizar
            ' and Rechazar it is False, and those methods only check whether the call ran.
            oSp.SpName = "Precio_Articulo_X_Sucursal_Consultar"

            ' Parameters are added by position, not by name. They must stay in this order:
            ' company, branch, article type, then article id.
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEmpresa))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pSuc_id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pTipo_Articulo_Id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pArticulo_id))
            If oSp.Execute Then
                ' When the procedure returns no table, nothing in _Data changes. In that case a
                ' Tabla left by an earlier Consultar or Listar call is still there when _Data is
                ' returned.
                If Not IsNothing(oSp.Data) Then

                    ' Callers find the result under this name. A DataSet refuses a second table
                    ' with the same name, so a Tabla left from an earlier call is removed first.
                    oSp.Data.TableName = "Tabla"
                    If _Data.Tables.Contains("Tabla") Then _Data.Tables.Remove("Tabla")
                    _Data.Tables.Add(oSp.Data)
                End If
            Else
                ' A failed Execute is turned into an exception so that it reaches the same Catch
                ' as any other error, carrying the procedure's message.
                Throw New Exception(oSp.MSG_Error)
            End If
            ' The caller receives the same DataSet object this instance keeps. Later calls that
            ' clear or replace tables in _Data also change what that caller sees.
            Return Me._Data


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' On any failure the result is Nothing, and _MsgError is not set here. Callers must
            ' test for Nothing before reading Tabla, and the message is only in the Save_Msg log.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs Precio_Articulo_X_Sucursal_Listar and returns _Data with the result as table "Tabla",
    ''' in the same way as Consultar. The filters are company, branch, policy, article type, price
    ''' number and state.
    ''' </summary>
    Public Function Listar(ByVal pEmpresa As Integer, ByVal pSuc_id As Integer, ByVal pPolitica_Id As Integer, _
                           ByVal pTipo_Articulo_Id As Integer, ByVal pEstado As String, ByVal pPrecio As Integer) As DataSet
        Try

            Dim oSp As New TStoreProcedure(Me._Transaccion.Conexion)
            Dim oData As New DataSet
            'Defino el nombre del store procedure
            oSp.ResultData = True
            oSp.SpName = "Precio_Articulo_X_Sucursal_Listar"

            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEmpresa))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pSuc_id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pPolitica_Id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pTipo_Articulo_Id))
            ' The parameter order differs from the method signature. pPrecio is sent before
            ' pEstado, matching the procedure's positional order, so swapping these two lines
            ' would give each value to the wrong parameter.
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pPrecio))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEstado))
            If oSp.Execute Then
                If Not IsNothing(oSp.Data) Then

                    ' The same naming and replacement as in Consultar. Consultar and Listar share
                    ' the Tabla slot in _Data, so whichever runs last decides what Tabla holds.
                    oSp.Data.TableName = "Tabla"
                    If _Data.Tables.Contains("Tabla") Then _Data.Tables.Remove("Tabla")
                    _Data.Tables.Add(oSp.Data)
                End If
            Else
                ' A failed Execute is raised so it falls into the Catch below, which logs it and
                ' returns Nothing.
                Throw New Exception(oSp.MSG_Error)
            End If
            Return Me._Data


        Catch ex As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Calls Precio_Articulo_X_Sucursal_Estado for one article price of a company and branch.
    ''' pPrecio selects which price and pEstado is the state passed to the procedure. The result is
    ''' a string, empty on success and the error text on failure.
    ''' </summary>
    Public Function Estado(ByVal pEmpresa As Integer, ByVal pSuc_id As Integer, _
                           ByVal pArticulo_Id As String, ByVal pPrecio As Integer, ByVal pEstado As String) As String
        Try

            Dim oSp As New TStoreProcedure(Me._Transaccion.Conexion)
            Dim oData As New DataSet
            'Defino el nombre del store procedure
            oSp.ResultData = False
            oSp.SpName = "Precio_Articulo_X_Sucursal_Estado"

            ' The five parameters are positional: company, branch, article, price number, state.
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEmpresa))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pSuc_id))

            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pPrecio))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEstado))

            ' Success depends only on Execute. Nothing read from the procedure reaches the caller,
            ' and _Data is not touched.
            If oSp.Execute Then
                If Not IsNothing(oSp.Data) Then
                    If oData.Tables.Count = 0 Then

                        oSp.Data.TableName = "Tabla"
                        oData.Tables.Add(oSp.Data)
                    Else

                        oData.Tables(0).Merge(oSp.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(oSp.MSG_Error)
            End If
            ' An empty string means the procedure ran. Callers test for "" rather than for True.
            Return ""

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' The caught message is both logged and returned, so the caller can show the same text
            ' that went to Save_Msg.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Calls Precio_Calculo_Autorizar for one article in one company and branch. Returns True when
    ''' the procedure ran and False after any failure, whose message is only logged. _MsgError is
    ''' not set by this method.
    ''' </summary>
    Public Function Autorizar(ByVal pEmpresa As Integer, ByVal pSuc_id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try

            Dim oSp As New TStoreProcedure(Me._Transaccion.Conexion)
            Dim oData As New DataSet
            'Defino el nombre del store procedure
            oSp.ResultData = False
            oSp.SpName = "Precio_Calculo_Autorizar"

            ' The three parameters are positional: company, branch, article.
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEmpresa))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pSuc_id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))

            ' As in Estado, any data the procedure returns stays local to this call. Neither Col
            ' nor _Data changes.
            If oSp.Execute Then
                If Not IsNothing(oSp.Data) Then
                    If oData.Tables.Count = 0 Then

                        oSp.Data.TableName = "Tabla"
                        oData.Tables.Add(oSp.Data)
                    Else

                        oData.Tables(0).Merge(oSp.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(oSp.MSG_Error)
            End If
            ' True reports only that the call succeeded. It says nothing about how many rows the
            ' procedure changed.
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls Precio_Calculo_Rechazar with the same three positional parameters as Autorizar and the
    ''' same result contract. True means the procedure ran; False means a failure was logged through
    ''' Save_Msg.
    ''' </summary>
    Public Function Rechazar(ByVal pEmpresa As Integer, ByVal pSuc_id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try

            Dim oSp As New TStoreProcedure(Me._Transaccion.Conexion)
            Dim oData As New DataSet
            'Defino el nombre del store procedure
            oSp.ResultData = False
            oSp.SpName = "Precio_Calculo_Rechazar"

            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pEmpresa))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pSuc_id))
            oSp.Param(New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))

            ' Success depends only on Execute, as in Autorizar. Nothing from the procedure is kept
            ' in Col or _Data.
            If oSp.Execute Then
                If Not IsNothing(oSp.Data) Then
                    If oData.Tables.Count = 0 Then

                        oSp.Data.TableName = "Tabla"
                        oData.Tables.Add(oSp.Data)
                    Else

                        oData.Tables(0).Merge(oSp.Data.Copy)
                    End If
                End If
            Else
                Throw New Exception(oSp.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            ' Failures are logged and reported as False. No message is stored in _MsgError, so
            ' callers needing the text must read it from the log.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
#End Region
#End Region

End Class
