' Checks cash-register closings in the Caja_Cierre table, on the current transaction's connection,
' that have no Z closing yet (Cierre_Z_Id equal to 0). One method confirms that each row loaded in
' Data exists in the database. Another reports whether the register in _Cols has such a closing. A
' third loads the earliest opening date of such closings into _Data. On failure each method
' returns False and puts the message in _MsgError and Save_Msg, so nothing is thrown to the
' caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports System.Data
Imports WELVAVEX.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TOperacionCaja
    Inherits TManagerTable

#Region "OtrosMetodos"


    ''' <summary>
    ''' Returns True only if every row in Data.Tables(0) matches a Caja_Cierre row with the same
    ''' four keys and Cierre_Z_Id 0. The first missing row or failed query ends the loop and returns
    ''' False, and an empty table returns True.
    ''' </summary>
    Public Function OperacionCaja_Validar_Cierres() As Boolean
        Try
            _MsgError = ""

            Dim Aux As New TQuery(_Transaccion.Conexion)

            For Each dr As DataRow In Data.Tables(0).Rows
                ' One query object serves every row, so it is cleared before each row's filters
                ' are added.
                Aux.Clear()
                Aux.Selected(New TField("A", "Emp_id"))
                Aux.From(New TFrom("Caja_Cierre", "A", True))
                Aux.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(dr.Item("Emp_Id")))
                Aux.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(dr.Item("Suc_id")))
                Aux.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(dr.Item("Caja_id")))
                Aux.Where(New TField("A", "Cierre_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Cierre_Id")))
                Aux.Where(New TField("A", "Cierre_Z_Id"), OperadoresFiltros.Igual, New TValue(0))

                If Aux.Open Then
                    ' A query that runs but finds no row is thrown as an error, so it reaches the
                    ' same catch as a failed query.
                    If Aux.RowCount = 0 Then Throw New Exception("El cierre " & dr.Item("Emp_Id") & "-" & dr.Item("Suc_id") & "-" & dr.Item("Caja_id") & "-" & dr.Item("Cierre_Id") & ", no está en la BD principal. Sincronice Local a Server.")
                Else
                    Throw New Exception(Aux.MSG_Error)
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when at least one closing of the register in _Cols is CLOSE with Cierre_Z_Id 0. A
    ''' failed query also returns False, so callers tell "none pending" from an error only through
    ''' _MsgError.
    ''' </summary>
    Public Function PendienteCierreZ() As Boolean
        Try
            Dim Aux As New TQuery(_Transaccion.Conexion)
            Aux.Selected(New TField("A", "Emp_id"))
            Aux.Selected(New TField("A", "Suc_id"))
            Aux.Selected(New TField("A", "Caja_id"))
            Aux.Selected(New TField("A", "Cierre_id"))
            Aux.From(New TFrom("Caja_Cierre", "A", True))

            Aux.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Aux.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            Aux.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            Aux.Where(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))
            Aux.Where(New TField("A", "Cierre_Z_Id"), OperadoresFiltros.Igual, New TValue(0))

            If Aux.Open Then
                Return Aux.RowCount > 0
            Else
                Metodos.Save_Msg(Me, Aux.MSG_Error, "PendienteCierreZ")
                _MsgError = Aux.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function ObtenerMinimaFechaAperturaCierres(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Aux As New TQuery(_Transaccion.Conexion)
            With Aux
                ' MIN over the matching closings gives a single row with column Fecha_Apertura.
                ' When nothing matches, SQL returns null there rather than no row.
                .Selected(New TMin(New TField("CC", "Cierre_Fecha_Apertura"), "Fecha_Apertura"))
                .From(New TFrom("Caja_Cierre", "CC", True))
                .Where(New TField("CC", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("CC", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("CC", "Caja_id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                .Where(New TField("CC", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))
                .Where(New TField("CC", "Cierre_Z_Id"), OperadoresFiltros.Igual, New TValue(0))

                If .Open Then
                    ' The result table goes into this object's _Data after Clear, so callers read
                    ' the date from the object's data, not from the Boolean return value.
                    Clear()
                    _Data.Tables.Add(Aux.Data)
                    _MsgError = String.Empty

                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
