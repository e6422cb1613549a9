' Rebuilds two dashboard tables, DSB_Compra and DSB_Diario, from lists of records. Each class
' handles one table. Its bulk method first calls Remove. It then copies each list item field by
' field into the shared _Cols record and calls Insert once per item. Insert builds a TInsert from
' _Cols and adds a generation timestamp. Any failure is passed to Save_Msg, stored in _MsgError
' and returned as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Partial Public Class TDashboardData
    Inherits TManagerTable
End Class
#Region ""
Public Class TDashCompra
    Inherits TManagerTable
#Region "Atributos"
    ''' <summary>
    ''' This is the working record that Compra_Insert overwrites for each list item and that Insert
    ''' reads. Anything assigned through Col is therefore what the next Insert writes.
    ''' </summary>
    Private _Cols As New TRegCompraDashboard
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Setting Col replaces the working record object. A caller can fill it and call Insert
    ''' directly to add one row without clearing the table first.
    ''' </summary>
    Public Property Col As TRegCompraDashboard
        Set(value As TRegCompraDashboard)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property



#End Region


#Region "Metodos"
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Writes one DSB_Compra row from the current _Cols values. If Execute fails, the builder's
    ''' message is logged with the context "Insert", kept in _MsgError, and the method returns
    ''' False. A thrown exception is handled the same way but logged under ex.Source.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim ins As New TInsert(_Transaccion.Conexion)
            ins.Table = "DSB_Compra"
            ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ins.Into("Compra_Periodo", New TValue(_Cols.Periodo))
            ins.Into("Compra_Fecha", New TValue(_Cols.Fecha))
            ins.Into("Suc_Nombre", New TValue(_Cols.Suc_Nombre))
            ins.Into("Suc_Direccion", New TValue(_Cols.Suc_Direccion))
            ins.Into("Tipo_Sucursal_Id", New TValue(_Cols.Tipo_Sucursal_Id))
            ins.Into("Tipo_Sucursal_Nombre", New TValue(_Cols.Tipo_Sucursal_Nombre))
            ins.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            ins.Into("Zona_Nombre", New TValue(_Cols.Zona_Nombre))
            ins.Into("Nivel1_Nombre", New TValue(_Cols.Nivel1_Nombre))
            ins.Into("Nivel2_Nombre", New TValue(_Cols.Nivel2_Nombre))
            ins.Into("Nivel3_Nombre", New TValue(_Cols.Nivel3_Nombre))
            ins.Into("Compra_Monto", New TValue(_Cols.Monto))
            ins.Into("Compra_Cantidad", New TValue(_Cols.Cantidad))
            ' This column is wrapped in TField instead of TValue, unlike every other column. The
            ' text Getdate() is therefore handed to the builder as a field expression, not as a
            ' literal value.
            ins.Into("Compra_Fecha_Generacion", New TField("Getdate()"))
            If ins.Execute Then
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
    ''' Returns True without touching the database, so rows are never updated here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the table name is set and no condition is added before Execute. Compra_Insert runs this
    ''' first, before adding the new rows.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "DSB_Compra"
            If del.Execute Then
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
    ''' Returns True without loading anything.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The filter is ignored and True is returned.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Order matters: Remove runs first. If it fails, its message is thrown into this method's own
    ''' catch, and no rows are inserted. With an empty list, Remove still runs and the method
    ''' returns True. Example: with three items where the second Insert fails, the first row has
    ''' already been executed, the third is never attempted, and the result is False.
    ''' </summary>
    Public Function Compra_Insert(pListaCompra As List(Of TRegCompraDashboard)) As Boolean
        Try
            If Remove() Then
                For Each r As TRegCompraDashboard In pListaCompra
                    ' Every field that Insert writes is copied here, including Fecha. A column
                    ' added to Insert but not copied here would reuse the previous item's value.
                    _Cols.Emp_Id = r.Emp_Id
                    _Cols.Suc_Id = r.Suc_Id
                    _Cols.Periodo = r.Periodo
                    _Cols.Fecha = r.Fecha
                    _Cols.Suc_Nombre = r.Suc_Nombre
                    _Cols.Suc_Direccion = r.Suc_Direccion
                    _Cols.Tipo_Sucursal_Id = r.Tipo_Sucursal_Id
                    _Cols.Tipo_Sucursal_Nombre = r.Tipo_Sucursal_Nombre
                    _Cols.Zona_Id = r.Zona_Id
                    _Cols.Zona_Nombre = r.Zona_Nombre
                    _Cols.Nivel1_Nombre = r.Nivel1_Nombre
                    _Cols.Nivel2_Nombre = r.Nivel2_Nombre
                    _Cols.Nivel3_Nombre = r.Nivel3_Nombre
                    _Cols.Monto = r.Monto
                    _Cols.Cantidad = r.Cantidad
                    ' Throwing MSG_Error stops the loop at the first failed row. The catch below
                    ' then logs the message again under ex.Source.
                    If Not Insert() Then Throw New Exception(MSG_Error)
                Next

            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing; no record loading is done for this table.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' No identity value is generated; the method always reports 0.
        Return 0
    End Function

#End Region
End Class
#End Region
#Region ""
''' <summary>
''' Mirrors TDashCompra for DSB_Diario. The rows carry sales amounts (exempt, discount, taxed and
''' tax) instead of purchase amount, quantity and date.
''' </summary>
Public Class TDashDiario
    Inherits TManagerTable
#Region "Atributos"
    ''' <summary>
    ''' This working record is shared by Diario_Insert and Insert in the same way as in TDashCompra.
    ''' </summary>
    Private _Cols As New TRegDiarioDashboard
#End Region

#Region "Propiedades"
    Public Property Col As TRegDiarioDashboard
        Set(value As TRegDiarioDashboard)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property

#End Region

#Region "Metodos"
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Writes one DSB_Diario row from _Cols. Periodo is stored as Venta_Periodo, and the row has no
    ''' separate date column. Failures are logged and returned as False, with the same handling as
    ''' in TDashCompra.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim ins As New TInsert(_Transaccion.Conexion)
            ins.Table = "DSB_Diario"
            ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ins.Into("Venta_Periodo", New TValue(_Cols.Periodo))
            ins.Into("Suc_Nombre", New TValue(_Cols.Suc_Nombre))
            ins.Into("Suc_Direccion", New TValue(_Cols.Suc_Direccion))
            ins.Into("Tipo_Sucursal_Id", New TValue(_Cols.Tipo_Sucursal_Id))
            ins.Into("Tipo_Sucursal_Nombre", New TValue(_Cols.Tipo_Sucursal_Nombre))
            ins.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            ins.Into("Zona_Nombre", New TValue(_Cols.Zona_Nombre))
            ins.Into("Nivel1_Nombre", New TValue(_Cols.Nivel1_Nombre))
            ins.Into("Nivel2_Nombre", New TValue(_Cols.Nivel2_Nombre))
            ins.Into("Nivel3_Nombre", New TValue(_Cols.Nivel3_Nombre))
            ins.Into("Venta_Exento", New TValue(_Cols.Exento))
            ins.Into("Venta_Descuento", New TValue(_Cols.Descuento))
            ins.Into("Venta_Gravado", New TValue(_Cols.Gravado))
            ins.Into("Venta_Impuesto", New TValue(_Cols.Impuesto))
            ' TField is used here, as in DSB_Compra, so Getdate() is passed as an expression
            ' rather than a literal value.
            ins.Into("Diario_Fecha_Generacion", New TField("Getdate()"))
            If ins.Execute Then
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
    ''' Returns True without touching the database.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only DSB_Diario is named and no condition is added before Execute. Diario_Insert depends on
    ''' this step succeeding before it inserts anything.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "DSB_Diario"
            If del.Execute Then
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

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Follows the same protocol as Compra_Insert: Remove first, then one Insert per item. It stops
    ''' at the first failure, so rows inserted before it are left in place. An empty list still runs
    ''' Remove and returns True.
    ''' </summary>
    Public Function Diario_Insert(pListaDiario As List(Of TRegDiarioDashboard)) As Boolean
        Try
            If Remove() Then
                For Each r As TRegDiarioDashboard In pListaDiario
                    ' The copy list must match the columns Insert writes. A field missing here
                    ' keeps the value from the previous item.
                    _Cols.Emp_Id = r.Emp_Id
                    _Cols.Suc_Id = r.Suc_Id
                    _Cols.Periodo = r.Periodo
                    _Cols.Suc_Nombre = r.Suc_Nombre
                    _Cols.Suc_Direccion = r.Suc_Direccion
                    _Cols.Tipo_Sucursal_Id = r.Tipo_Sucursal_Id
                    _Cols.Tipo_Sucursal_Nombre = r.Tipo_Sucursal_Nombre
                    _Cols.Zona_Id = r.Zona_Id
                    _Cols.Zona_Nombre = r.Zona_Nombre
                    _Cols.Nivel1_Nombre = r.Nivel1_Nombre
                    _Cols.Nivel2_Nombre = r.Nivel2_Nombre
                    _Cols.Nivel3_Nombre = r.Nivel3_Nombre
                    _Cols.Exento = r.Exento
                    _Cols.Descuento = r.Descuento
                    _Cols.Gravado = r.Gravado
                    _Cols.Impuesto = r.Impuesto
                    ' Throwing here ends the loop, and the failing row's message is logged a
                    ' second time by the catch.
                    If Not Insert() Then Throw New Exception(MSG_Error)
                Next

            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing; no record loading is done for this table.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Returns 0; this table has no identity sequence here.
        Return 0
    End Function

#End Region
End Class
#End Region
