' Recalculates the six sale prices and their margins for the branch-article rows listed in a
' temporary table, using a percentage markup over current cost. Two UPDATE statements share one
' inner join on company, branch and article. The first writes prices through the database function
' [dbo].[Obtener_Precio]. The second derives margins from the prices just written, so the order of
' the two updates matters. Any error is recorded and returned as False.
Option Explicit On
Option Strict On

Imports System.Data
Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

#Region "Funciones Privadas"

#Region "Precio"

    ''' <summary>
    ''' pTablaTemporal must provide Emp_Id, Suc_Id, Articulo_Id and percentage columns Valor1 to
    ''' Valor6. Returns True only when both updates execute; otherwise _MsgError holds the message.
    ''' </summary>
    Private Function Utilizar_Formula_MargenSobreCosto(ByVal pTablaTemporal As String) As Boolean
        Dim bOk As Boolean

        Try
            ' Both updates reuse this join object, so the margin pass touches exactly the rows the
            ' price pass changed.
            Dim oJoin As New TJoin(TTipoJoin.Inner, pTablaTemporal, "TMP", True)
            With oJoin
                .Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("TMP", "Emp_Id"))
                .Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("TMP", "Suc_Id"))
                .Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
                ' Only Valor1 is filtered to be greater than zero; Valor2 to Valor6 are applied as
                ' they come, even if zero.
                .Where(New TField("TMP", "Valor1"), OperadoresFiltros.Mayor, New TValue(0))
            End With

            ' Agregar a la consulta el calculo de los precio
            Dim oUpdatePrecio As New TUpdate(_Transaccion.Conexion)
            With oUpdatePrecio
                .Table = "Articulo_x_Sucursal"
                ' Example: a cost of 50 and Valor1 of 20 give 50 + Round(50 * 20 / 100, 4) = 60.
                ' That value goes to Obtener_Precio with company, branch and article, and the
                ' function's result is what gets stored.
                .SetValue("AxS_Precio1", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor1 / 100), 4))"))
                .SetValue("AxS_Precio2", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor2 / 100), 4))"))
                .SetValue("AxS_Precio3", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor3 / 100), 4))"))
                .SetValue("AxS_Precio4", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor4 / 100), 4))"))
                .SetValue("AxS_Precio5", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor5 / 100), 4))"))
                .SetValue("AxS_Precio6", New TField("", "[dbo].[Obtener_Precio](AXS.Emp_Id, AXS.Suc_Id, AXS.Articulo_Id, AXS.AxS_Costo_Actual + Round((AXS.AxS_Costo_Actual * TMP.Valor6 / 100), 4))"))
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()"))

                ' Aliasing the target as AXS lets the raw SQL fragments above refer to AXS
                ' columns.
                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(oJoin)

                ' A failed execute throws, so the margin update below is skipped.
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Agregar a la consulta para el calculo del margen.
            Dim oExpM1 As New TExpOperation(New TField("AXS", "AxS_Precio1"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))
            Dim oExpM2 As New TExpOperation(New TField("AXS", "AxS_Precio2"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))
            Dim oExpM3 As New TExpOperation(New TField("AXS", "AxS_Precio3"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))
            Dim oExpM4 As New TExpOperation(New TField("AXS", "AxS_Precio4"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))
            Dim oExpM5 As New TExpOperation(New TField("AXS", "AxS_Precio5"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))
            Dim oExpM6 As New TExpOperation(New TField("AXS", "AxS_Precio6"), OperacionExp.Div, New TField("", "NULLIF(AXS.AxS_Costo_Actual, 0)"))

            ' Subtracting 1 turns the price-to-cost ratio into a fractional markup; for example,
            ' 60 / 50 - 1 = 0.2.
            Dim oExp1 As New TExpOperation(oExpM1, OperacionExp.Resta, New TValue(1))
            Dim oExp2 As New TExpOperation(oExpM2, OperacionExp.Resta, New TValue(1))
            Dim oExp3 As New TExpOperation(oExpM3, OperacionExp.Resta, New TValue(1))
            Dim oExp4 As New TExpOperation(oExpM4, OperacionExp.Resta, New TValue(1))
            Dim oExp5 As New TExpOperation(oExpM5, OperacionExp.Resta, New TValue(1))
            Dim oExp6 As New TExpOperation(oExpM6, OperacionExp.Resta, New TValue(1))

            ' Rounding to 4 decimals happens before multiplying by 100, so margins keep at most
            ' two decimals; for example, 0.12345 becomes 0.1235 and then 12.35.
            Dim oOp1 As New TExpOperation(New TRound(oExp1, 4, 0), OperacionExp.Mult, New TValue(100))
            Dim oOp2 As New TExpOperation(New TRound(oExp2, 4, 0), OperacionExp.Mult, New TValue(100))
            Dim oOp3 As New TExpOperation(New TRound(oExp3, 4, 0), OperacionExp.Mult, New TValue(100))
            Dim oOp4 As New TExpOperation(New TRound(oExp4, 4, 0), OperacionExp.Mult, New TValue(100))
            Dim oOp5 As New TExpOperation(New TRound(oExp5, 4, 0), OperacionExp.Mult, New TValue(100))
            Dim oOp6 As New TExpOperation(New TRound(oExp6, 4, 0), OperacionExp.Mult, New TValue(100))

            Dim oUpdateMargen As New TUpdate(_Transaccion.Conexion)
            With oUpdateMargen
                .Table = "Articulo_x_Sucursal"
                .SetValue("AxS_Margen1", oOp1)
                .SetValue("AxS_Margen2", oOp2)
                .SetValue("AxS_Margen3", oOp3)
                .SetValue("AxS_Margen4", oOp4)
                .SetValue("AxS_Margen5", oOp5)
                .SetValue("AxS_Margen6", oOp6)
                ' The update timestamp is set again, so it reflects the margin pass.
                .SetValue("AxS_Fec_Actualizacion", New TField("", "GetDate()"))

                .From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                .From(oJoin)

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            bOk = True
        Catch ex As Exception
            ' The error is logged through MENSAJES and kept in _MsgError; the caller sees False
            ' instead of an exception.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            bOk = False
        End Try

        Return bOk
    End Function

#End Region

#End Region

End Class
