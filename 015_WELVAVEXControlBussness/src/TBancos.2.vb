Imports WELVAVEX.AccesoDatos

''' <summary>
''' The rest of the banking façade WCFContabilidad names (Bancos_Lista_Categorias).
''' </summary>
Partial Public Class TBancos

    ''' <summary>
    ''' The distinct banks (Banco_Id, Banco_Nombre) of the Banco catalog, ordered by name, as one
    ''' table; the catalog is kept per company, so pCadena_Id does not narrow it. An error DataSet
    ''' for a failure, Nothing for an invalid key.
    ''' </summary>
    Public Function Bancos_Lista_Categorias(pConexion As String, pCadena_Id As Integer) As DataSet
        Dim rDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vSel As New TQuery(_Transaccion.Conexion)
                vSel.Distinct = True
                vSel.Selected(New TField("A", "Banco_Id"))
                vSel.Selected(New TField("A", "Banco_Nombre"))
                vSel.From(New TFrom("Banco", "A", True))
                vSel.OrdenBy(New TField("A", "Banco_Nombre"), TipoOrden.Ascendente)
                If vSel.Open Then
                    rDatos = New DataSet
                    rDatos.Tables.Add(vSel.Data)
                Else
                    rDatos = GenereDSError(vSel.MSG_Error)
                End If
            End If
        Catch ex As Exception
            rDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rDatos
    End Function
End Class
