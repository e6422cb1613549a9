' Keeps an article's unit factor consistent with its stock and links a child article to branches
' and warehouses, using queries, an update and a stored procedure that all run on the connection
' of the current _Transaccion. ActualizarFactor first asks VerificaCambioFactor whether the
' parent's stored factor differs from _Cols.Factor_Unitario, then TieneExistencias whether the
' article holds stock, and only writes the new factor when it changed and no stock exists.
' Failures go to _MsgError or Save_Msg, and each method returns False instead of raising.
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable

#Region "Atributos"
#End Region

#Region "Metodos"
    ''' <summary>
    ''' Returns True both when the factor was written and when nothing changed; False means a stock
    ''' block, a failed update or an exception, with the reason in _MsgError.
    ''' </summary>
    Private Function ActualizarFactor() As Boolean
        Try
            If VerificaCambioFactor() Then
                If Not TieneExistencias() Then
                    ' actualizo el factor
                    Dim Upd As TUpdate
                    ' The update shares the transaction's connection, so it commits or rolls back
                    ' together with the rest of the save.
                    Upd = New TUpdate(_Transaccion.Conexion)

                    With Upd
                        .Table = "Articulo"
                        .SetValue("Articulo_Factor_Unitario", New TValue(_Cols.Factor_Unitario))
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        ' The row updated is the parent article (Codigo_Padre), while the stock
                        ' check looks at Articulo_Id.
                        .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Padre))

                        If .Execute Then
                            Return True
                        Else
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    End With
                Else
                    _MsgError = "El factor no se puede cambiar, el artículo tiene existencias"
                    Return False
                End If
            Else
                Return True
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls CU_Asociar_Articulo with company, parent code and child id, in that positional order;
    ''' a False result carries the procedure's error in _MsgError.
    ''' </summary>
    Private Function AsociarArticuloHijoASucursalesBodegas() As Boolean
        Try
            Dim _Sp As New TStoreProcedure(_Transaccion.Conexion)
            _Sp.SpName = "CU_Asociar_Articulo"

            _Sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            _Sp.Param(New TValue(_Cols.Codigo_Padre), TTipoParamSP.Input)
            _Sp.Param(New TValue(_Cols.Articulo_Id), TTipoParamSP.Input)

            If Not _Sp.Execute Then
                _MsgError = _Sp.MSG_Error
                Return False
            End If
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans every warehouse row of the article; a query failure is logged and reported as no
    ''' stock, so ActualizarFactor would go on to update.
    ''' </summary>
    Private Function TieneExistencias() As Boolean
        Try
            Dim _Qty As TQuery
            _Qty = New TQuery(_Transaccion.Conexion)
            With _Qty
                .Selected(New TField("A", "AxB_Existencia", "Existencia"))
                .From(New TFrom("Articulo_x_Bodega", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Any row with Existencia above zero counts as stock.
                        For i As Integer = 0 To .Data.Rows.Count - 1
                            ' Rows with Existencia 0, 0 and 3 return True at the third row; all
                            ' zero or negative return False.
                            If .Data.Rows(i)("Existencia") > 0 Then Return True
                        Next
                        Return False
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "TieneExistencias")
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    Private Function VerificaCambioFactor() As Boolean
        Try
            Dim _Qty As TQuery
            _Qty = New TQuery(_Transaccion.Conexion)
            With _Qty
                .Selected(New TField("A", "Articulo_Factor_Unitario"))
                .From(New TFrom("Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Padre))

                If .Open Then
                    ' For example, factor 12 in _Cols against 6 stored returns True. If no parent
                    ' row exists, Rows(0) throws and the catch returns False, which
                    ' ActualizarFactor reads as no change.
                    If _Cols.Factor_Unitario <> .Data.Rows(0)("Articulo_Factor_Unitario") Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "VerificaCambioFactor")
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function
#End Region
End Class
