Imports WELVAVEX.AccesoTablas

''' <summary>
''' The banking façade the services name (the C# TBancos of part 014 has no bank list): the banks
''' of a company, read through the Banco catalog of 011.
''' </summary>
Partial Public Class TBancos
    Inherits WELVAVEX.ControlBussness.TControlBusiness

    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.Bancos)
    End Sub

    ''' <summary>
    ''' Every bank of pEmp_id with its currency, ordered by name; the Banco catalog is kept per
    ''' company, so pCadena_Id does not narrow it. Nothing for an invalid key or a failure.
    ''' </summary>
    Public Function Bancos_Lista(pConexion As String, pCadena_Id As Integer, pEmp_id As Integer) As List(Of TRegBanco)
        Dim rLista As List(Of TRegBanco) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                rLista = New WELVAVEX.Catalogos.TBanco(_Transaccion.Conexion).Lista(New ParamFilter With {.TipoFiltro = TParam.Ninguno, .Empresa = pEmp_id, .Cadena = pCadena_Id})
            End If
        Catch ex As Exception
            rLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return rLista
    End Function
End Class
