' Removes one kiosk-by-branch row through the TKioscoxSucursal wrapper and reports success as
' True; validation failure, a failed Remove or any exception yields False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo

    Inherits TControlBusiness


    Public Function Kiosco_x_Sucursal_Delete(ByVal pConexion As String, ByVal pDatos As TRegKioscoxSucursal) As Boolean
        Dim _Error As Boolean = True

        Try

            If ValidarConexion(pConexion) Then

                Dim mTabla As New TKioscoxSucursal(_Transaccion.Conexion)
                With mTabla

                    .Col.Emp_Id = pDatos.Emp_Id
                    .Col.Suc_Id = pDatos.Suc_Id
                    .Col.Kiosco_Id = pDatos.Kiosco_Id
                    ' The branch list is sent as one comma-joined string, e.g. {"3","7"} becomes
                    ' "3,7".
                    Dim _Lista As String = String.Join(",", pDatos.Lista_Suc.ToArray())
                    .Col.Lista = _Lista
                End With

                If Not mTabla.Remove() Then
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            ' Despite its name, _Error holds the success flag, so an exception returns False.
            _Error = False
        Finally
            ' Runs even after the early Return False statements.
            _Transaccion.Conexion.Close()
        End Try

        Return _Error

    End Function



End Class
