' Maps rows of Eco_Gasto_Envio_X_Articulo, which tie a company, a shipping charge and an article
' to an amount, to and from the TRegEcoGastoEnvioXArticulo record held in Col. Callers fill Col
' and then call Insert, Modify, Remove or ListKey, and each builds a TInsert, TUpdate, TDelete or
' TQuery on the connection of the shared _Transaccion and runs it. Apart from GetNext_Identity,
' which throws, these methods catch failures: they log the message with Save_Msg, copy it into
' _MsgError and return False, Nothing, 0 or -1. ListKey stores its result in _Data, and
' Record_Load copies the first row back into Col. Lista and Calcular_Gastos_Envio also read
' Eco_Gasto_Envio, for charge names and for a weight-based cost.
#Region "Importaciones"

Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

#End Region

Public Class TEcoGastoEnvioXArticulo
     Inherits TManagerTable
#Region "Campos"
    'Variable Interna que contiene las propiedades de la tabla
    Dim _Cols As New TRegEcoGastoEnvioXArticulo
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' The record whose key columns (Emp_Id, Gasto_Id, Articulo_Id) and values drive Insert,
    ''' Modify, Remove, ListKey, Calcular_Gastos_Envio and GetNext_Identity. Setting it replaces the
    ''' whole record that those methods read.
    ''' </summary>
    Public Property Col As TRegEcoGastoEnvioXArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoGastoEnvioXArticulo)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Constructores"

    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Writes one row from Col. The update date is stamped with the application's Now rather than
    ''' taken from the record. A failed execute does not throw: it returns False with the reason in
    ''' _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            '// Instancia la clase que tiene el sql para insertar registros en esta tabla
            Dim ins As New TInsert(_Transaccion.Conexion)
            ins.Table = "Eco_Gasto_Envio_X_Articulo"
            '//Define el campo,valor para el sql insert
            ins.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            '//Define el campo,valor para el sql insert
            ins.Into("Gasto_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            '//Define el campo,valor para el sql insert
            ins.Into("Articulo_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            '//Define el campo,valor para el sql insert
            ins.Into("GEXA_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.GEXA_Monto))
            '//Define el campo,valor para el sql insert
            ins.Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
            ins.Into("GEXA_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If ins.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ins.MSG_Error, "Insert")
                _MsgError = ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates only the amount, the update date and the user. The three key columns are used only
    ''' as filters, so this method cannot move a row to another company, charge or article.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upt As New TUpdate(_Transaccion.Conexion)
            Upt.Table = "Eco_Gasto_Envio_X_Articulo"
            Upt.SetValue("GEXA_Monto", New WELVAVEX.AccesoDatos.TValue(_Cols.GEXA_Monto))
            Upt.SetValue("GEXA_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            Upt.SetValue("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))

            Upt.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            Upt.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            Upt.Where(New WELVAVEX.AccesoDatos.TField("Articulo_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            If Upt.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Upt.MSG_Error, "Modify")
                _MsgError = Upt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the single row that matches all three key columns in Col. When no row matches, the
    ''' result depends on what TDelete.Execute reports.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "Eco_Gasto_Envio_X_Articulo"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            del.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            del.Where(New WELVAVEX.AccesoDatos.TField("Articulo_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            If del.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Filters only by company and article, not by Gasto_Id. The result can therefore hold several
    ''' rows, but Record_Load copies only the first one into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "GEXA_Monto"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"))
            qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Articulo", "A", True))

            qry.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            qry.Where(New WELVAVEX.AccesoDatos.TField("Articulo_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

            If qry.Open Then
                If qry.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads table 0, row 0 of _Data, so the new result must be the
                    ' table at that index when Record_Load runs.
                    Me.Clear()
                    _Data.Tables.Add(qry.Data)
                    Record_Load()
                    Return True
                Else
                    ' With no rows, _Eof is set, Col is reset to its initial values and the method
                    ' returns False. A caller cannot tell this case from a query error by the
                    ' return value alone, only by _MsgError.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "ListKey")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every charge row of the given company and article, whatever its Gasto_Id. It takes
    ''' its filters from the parameters instead of Col, and failures are logged under the label
    ''' "Remove".
    ''' </summary>
    Public Function RemoveByArticulo(ByVal pEmp_Id As Integer, _
                                     ByVal pArticulo_Id As String) As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "Eco_Gasto_Envio_X_Articulo"
            del.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            del.Where(New WELVAVEX.AccesoDatos.TField("Articulo_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            If del.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Joins each article row (A) to its charge (B) on Gasto_Id to add the charge name. The columns
    ''' are aliased so the loop can read them by short names. It returns an empty list when nothing
    ''' matches and Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, _
                          ByVal pArticulo_Id As String) As List(Of TRegEcoGastoEnvioXArticulo)
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            Dim lst As New List(Of TRegEcoGastoEnvioXArticulo)
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id", "Gasto"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "GEXA_Monto", "Monto"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id", "Articulo"))
            qry.Selected(New WELVAVEX.AccesoDatos.TField("B", "Gasto_Nombre", "Nombre"))
            qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio", "B", True))
            qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Articulo", "A", True))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            qry.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArticulo_Id))
            qry.Where(New WELVAVEX.AccesoDatos.TField("B", "Gasto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"))
            If qry.Open Then
                '// Obtiene el result set del sql
                Dim dt As Data.DataTable = qry.Data
                '// Transfiere los datos del result set a la lista propiedades
                For Each reg As DataRow In dt.Rows
                    ' Emp_Id is not filled on these records, so each one carries only the charge,
                    ' the article, the amount and the name.
                    Dim reg_det As New TRegEcoGastoEnvioXArticulo
                    reg_det.Gasto_Id = reg("Gasto")
                    reg_det.Articulo_Id = reg("Articulo")
                    reg_det.GEXA_Monto = reg("Monto")
                    reg_det.Nombre_Gasto = reg("Nombre")
                    lst.Add(reg_det)
                Next
                Return lst
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qry.MSG_Error, "Lista")
                _MsgError = qry.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Computes the cost for the charge in Col.Gasto_Id. Up to the base maximum weight it is the
    ''' base amount; above it, each started unit of extra weight adds the extra amount. For example,
    ''' with base weight 5, base amount 10 and extra amount 2, a weight of 7.3 gives ceiling(2.3) =
    ''' 3, so 3 * 2 + 10 = 16, and a weight of 3 gives 10.
    ''' </summary>
    Public Function Calcular_Gastos_Envio(ByVal pPeso As Double) As Double
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            ' The weight is formatted with InvariantCulture so the SQL text always uses a dot as
            ' the decimal separator, whatever the thread culture. When the weight equals the base
            ' maximum, ceiling(0) adds nothing and the result is the base amount.
            Qry.Selected(New WELVAVEX.AccesoDatos.TField("", _
            "case When  Gasto_Peso_Base_Maximo <= " & pPeso.ToString(System.Globalization.CultureInfo.InvariantCulture) & " then " & _
             "(ceiling(" & pPeso.ToString(System.Globalization.CultureInfo.InvariantCulture) & " - Gasto_Peso_Base_Maximo) * Gasto_Monto_Peso_Extra) " & _
                     " + Gasto_Monto_Base_Maximo " & _
            " else Gasto_Monto_Base_Maximo " & _
            " End", "Monto"))
            Qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio", True))
            Qry.Where(New WELVAVEX.AccesoDatos.TField("Gasto_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Gasto_Id))
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    Return Qry.Data.Rows(0)("Monto")
                Else
                    ' A missing charge and a failed query both return 0, the same as a free
                    ' shipment. Only an exception returns -1.
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

#End Region

#Region "Metodos mapeo logico a fisico <-> bd"
    ''' <summary>
    ''' Copies the first row of _Data into Col after resetting it. Only Articulo_Id is protected
    ''' against DBNull, and it becomes an empty string. The other three columns are assigned
    ''' directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_id")
            _Cols.Gasto_Id = .Item("Gasto_Id")
            _Cols.GEXA_Monto = .Item("GEXA_Monto")
            _Cols.Articulo_Id = IIf(Not IsDBNull(.Item("Articulo_Id")), .Item("Articulo_Id"), "")
        End With

    End Sub

    ''' <summary>
    ''' Returns the next Gasto_Id as the company's highest Gasto_Id across all its products plus
    ''' one. It gives 1 when the company has no rows; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)
        qry.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Gasto_Id"), "Maximo"))
        qry.From(New WELVAVEX.AccesoDatos.TFrom("Eco_Gasto_Envio_X_Articulo", "A", True))

        qry.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        If qry.Open Then
            ' MAX over no rows yields a single row holding DBNull, so that case is what starts the
            ' numbering at 1. For example, if the company's highest Gasto_Id is 4, the next value
            ' is 5.
            If IsDBNull(qry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return qry.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(qry.MSG_Error)
        End If
    End Function
#End Region
End Class
