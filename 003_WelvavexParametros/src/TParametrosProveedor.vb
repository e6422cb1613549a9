' Reads and saves cost-variation and bonus VAT-base settings for one company and supplier, stored
' as name/value rows in Parametro_Proveedor. The constructor wraps the connection in a
' TTransaction used by both public methods. Load filters by company and supplier and fills Param
' through the private Load, starting from defaults. Save deletes that pair's rows and inserts
' three fresh ones in one transaction. Any failure is caught, logged through Save_Msg, stored in
' MSG_Error, and reported as False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TParametrosProveedor
#Region "Campos de orden de compra"
    Private _Transaccion As Welvavex.AccesoDatos.TTransaction
    Private _Param As TRegParamProveedor
    Private _MsgError As String

    ''' <summary>
    ''' These names serve both as the stored Parametro_Nombre values and as the keys the private
    ''' Load matches on.
    ''' </summary>
    Private Const ps_Porcentaje_Variacion_Costo_Orden As String = "Porcentaje_Variacion_Costo_Orden"
    Private Const ps_Porcentaje_Variacion_Costo_Entrada As String = "Porcentaje_Variacion_Costo_Entrada"
    Private Const ps_Base_CalculoIVA_Bonificacion As String = "Base_CalculoIVA_Bonificacion"
#End Region

    Sub New(pConexion As Welvavex.AccesoDatos.Acceso_Generico)
        _Transaccion = New Welvavex.AccesoDatos.TTransaction(pConexion)
        _Param = New TRegParamProveedor
    End Sub

    Public Property Param As TRegParamProveedor
        Get
            Return _Param
        End Get
        Set(value As TRegParamProveedor)
            _Param = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property

    ''' <summary>
    ''' The two ids only filter the query; they are not copied into Param, so a caller must set
    ''' Param.Emp_Id and Param.Prov_Id before Save.
    ''' </summary>
    Public Function Load(pEmp_id As Integer, pProveedor_id As Integer) As Boolean
        Try
            Dim lQuery As New Welvavex.AccesoDatos.TQuery(_Transaccion.Conexion)

            lQuery.Selected(New Welvavex.AccesoDatos.TField("A", "Parametro_Nombre"))
            lQuery.Selected(New Welvavex.AccesoDatos.TField("A", "Parametro_Valor"))
            lQuery.From(New Welvavex.AccesoDatos.TFrom("Parametro_Proveedor", "A", True))

            lQuery.Where(New Welvavex.AccesoDatos.TField("A", "Emp_Id"), Welvavex.AccesoDatos.OperadoresFiltros.Igual, New Welvavex.AccesoDatos.TValue(pEmp_id))
            lQuery.Where(New Welvavex.AccesoDatos.TField("A", "Prov_Id"), Welvavex.AccesoDatos.OperadoresFiltros.Igual, New Welvavex.AccesoDatos.TValue(pProveedor_id))

            If lQuery.Open Then
                Load(lQuery.Data)
                Return True
            Else
                ' Throwing here sends a failed Open down the same catch path as any other error.
                Throw New Exception(lQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Load")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function Save() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim lInsert As New Welvavex.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim lDelete As New Welvavex.AccesoDatos.TDelete(_Transaccion.Conexion)
            lDelete.Table = "Parametro_Proveedor"
            ' Only the rows for the current Param company and supplier are deleted, so other
            ' suppliers' settings are untouched.
            lDelete.Where(New Welvavex.AccesoDatos.TField("Emp_Id"), Welvavex.AccesoDatos.OperadoresFiltros.Igual, New Welvavex.AccesoDatos.TValue(_Param.Emp_Id))
            lDelete.Where(New Welvavex.AccesoDatos.TField("Prov_Id"), Welvavex.AccesoDatos.OperadoresFiltros.Igual, New Welvavex.AccesoDatos.TValue(_Param.Prov_Id))
            If Not lDelete.Execute() Then Throw New Exception(lDelete.MSG_Error)

            ' The percentages are passed to a String parameter, so a value of 5 is stored as "5".
            Save(lInsert, ps_Porcentaje_Variacion_Costo_Orden, _Param.Porcentaje_Variacion_Costo_Orden)
            Save(lInsert, ps_Porcentaje_Variacion_Costo_Entrada, _Param.Porcentaje_Variacion_Costo_Entrada)
            Save(lInsert, ps_Base_CalculoIVA_Bonificacion, _Param.Base_CalculoIVA_Bonificacion)


            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Rollback runs before logging, so any delete or insert already done for this pair is
            ' undone.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Save")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Private Sub Save(pInsert As Welvavex.AccesoDatos.TInsert, pCampo As String, pValor As String)
        pInsert.Clear()
        pInsert.Table = "Parametro_Proveedor"
        ' Every row carries the company and supplier ids from _Param, matching the delete's
        ' filter.
        pInsert.Into("Emp_Id", New Welvavex.AccesoDatos.TValue(_Param.Emp_Id))
        pInsert.Into("Prov_Id", New Welvavex.AccesoDatos.TValue(_Param.Prov_Id))
        pInsert.Into("Parametro_Nombre", New Welvavex.AccesoDatos.TValue(pCampo))
        pInsert.Into("Parametro_Valor", New Welvavex.AccesoDatos.TValue(pValor))
        ' The timestamp is given as the field expression GETDATE(), not as a client-side value.
        pInsert.Into("Parametro_Fec_Actualizacion", New Welvavex.AccesoDatos.TField("GETDATE()"))

        If Not pInsert.Execute Then
            ' The parameter name is prefixed so the message shows which of the three inserts
            ' failed.
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub
    Private Sub Load(pData As DataTable)
        ' Si No hay registro poner los default
        _Param.Porcentaje_Variacion_Costo_Orden = 0
        _Param.Porcentaje_Variacion_Costo_Entrada = 0
        _Param.Base_CalculoIVA_Bonificacion = "CB-D"

        If pData.Rows.Count > 0 Then
            For Each lRow As DataRow In pData.Rows
                ' Unknown names are ignored, and a name that appears twice is overwritten by the
                ' later row.
                Select Case lRow("Parametro_Nombre")
                    Case ps_Porcentaje_Variacion_Costo_Orden
                        ' The stored text is converted implicitly to the property's type, so a
                        ' value such as "2.5" must convert cleanly.
                        _Param.Porcentaje_Variacion_Costo_Orden = lRow("Parametro_Valor")
                    Case ps_Porcentaje_Variacion_Costo_Entrada
                        _Param.Porcentaje_Variacion_Costo_Entrada = lRow("Parametro_Valor")
                    Case ps_Base_CalculoIVA_Bonificacion
                        _Param.Base_CalculoIVA_Bonificacion = lRow("Parametro_Valor")
                End Select
            Next
        End If
    End Sub
End Class
