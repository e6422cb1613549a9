' Looks up the five cost-center values set up for a company, branch and chain. It does this by
' matching the SAP cost-center catalog against the GENERAL accounting entry definitions, using the
' caller's transaction connection. Each row fills the slot for its dimension unless it equals the
' chain's zero value, and unfilled slots stay empty strings.
Imports WELVAVEX.AccesoDatos

Public Class TCentroCosto

    Public Property CentroCosto As String = ""
    Public Property CentroCosto2 As String = ""
    Public Property CentroCosto3 As String = ""
    Public Property CentroCosto4 As String = ""
    Public Property CentroCosto5 As String = ""

    ''' <summary>
    ''' Private, so instances come only from RetornaCentroCostos, with dimensions 1 to 5 mapped in
    ''' argument order.
    ''' </summary>
    Private Sub New(ByVal pCC As String, ByVal pCC2 As String, ByVal pCC3 As String, ByVal pCC4 As String, ByVal pCC5 As String)
        CentroCosto = pCC
        CentroCosto2 = pCC2
        CentroCosto3 = pCC3
        CentroCosto4 = pCC4
        CentroCosto5 = pCC5
    End Sub

    Public Shared Function RetornaCentroCostos(ByVal _Transaccion As TTransaction, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCadena_id As Integer) As TCentroCosto
        Dim _Parametro As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)
        ' Loaded so the chain's CentroCostoCero value can be used below to discard zero cost
        ' centers.
        _Parametro.Load(pEmp_id, pCadena_id)

        Dim CC1 As String = ""
        Dim CC2 As String = ""
        Dim CC3 As String = ""
        Dim CC4 As String = ""
        Dim CC5 As String = ""

        Dim _Sql As New TQuery(_Transaccion.Conexion)
        With _Sql
            .Selected(New TField("A", "Dimension_ID"))
            .Selected(New TField("A", "ID"))

            .From(New TFrom("SAP_Catalogo_Centro_Costo", "A", True))
            .From(New TFrom("CON_Asiento_Definicion", "B", True))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            .Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_id))
            .Where(New TField("B", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            .Where(New TField("B", "Asiento_Tipo"), OperadoresFiltros.Igual, New TConjuntoString("GENERAL"))
            ' Builds the account key from the dimension, so a row with Dimension_ID 3 matches only
            ' an Asiento_Cuenta_id of "CC_3".
            .Where(New TConcat(New TConjuntoString("CC_"), New TConvertToString(New TField("A", "Dimension_ID")), ""), OperadoresFiltros.Igual, New TField("B", "Asiento_Cuenta_id"))
            .Where(New TField("A", "ID"), OperadoresFiltros.Igual, New TField("B", "Asiento_Cuenta_Conta"))
        End With

        If _Sql.Open Then

            For Each oRow As System.Data.DataRow In _Sql.Data.Rows

                ' Dimension 1 is compared with CentroCostoCero as is, and dimension n from 2 to 5
                ' with CentroCostoCero plus the digit n. If several rows share a dimension, the
                ' last one read wins.
                Select Case oRow.Item("Dimension_ID")
                    Case 1
                        If _Parametro.Param.CentroCostoCero <> oRow.Item("ID") Then CC1 = oRow.Item("ID")
                    Case 2
                        If _Parametro.Param.CentroCostoCero & "2" <> oRow.Item("ID") Then CC2 = oRow.Item("ID")
                    Case 3
                        If _Parametro.Param.CentroCostoCero & "3" <> oRow.Item("ID") Then CC3 = oRow.Item("ID")
                    Case 4
                        If _Parametro.Param.CentroCostoCero & "4" <> oRow.Item("ID") Then CC4 = oRow.Item("ID")
                    Case 5
                        If _Parametro.Param.CentroCostoCero & "5" <> oRow.Item("ID") Then CC5 = oRow.Item("ID")
                End Select

            Next

        Else
            ' A failed query raises the query's error text rather than returning empty cost
            ' centers.
            Throw New Exception(_Sql.MSG_Error)
        End If


        Dim _Resultado As New TCentroCosto(CC1, CC2, CC3, CC4, CC5)
        Return _Resultado

    End Function

End Class
