' Checks whether a department code exists in Codigos_Departamentos_GT and has at least a given
' number of municipalities. The table operations inherited from TManagerTable are not implemented
' here; the class only offers this lookup.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TCodigosDepartamentosGT
    Inherits TManagerTable

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Overrides Function Insert() As Boolean 
    End Function

    Public Overrides Function Remove() As Boolean 
    End Function

    Public Overrides Function Modify() As Boolean 
    End Function
    Public Overrides Function ListKey() As Boolean 
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean 
    End Function
    Protected Overrides Function GetNext_Identity() As Long 
    End Function


    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Returns True only when a row matches both filters. For example, pDepto 5 and pMunic 12
    ''' succeed only if department 5 has Dpto_CantMunicipios of 12 or more. False also comes back on
    ''' a failed query or an exception, so callers must check _MsgError to tell "not found" from an
    ''' error.
    ''' </summary>
    Public Function Existe(pDepto As Integer, pMunic As Integer) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Clear()
            Query.Selected(New TField("A", "Dpto_id"))
            Query.From(New TFrom("Codigos_Departamentos_GT", "A", True))
            Query.Where(New TField("Dpto_id"), OperadoresFiltros.Igual, New TValue(pDepto))
            Query.Where(New TField("Dpto_CantMunicipios"), OperadoresFiltros.MayorOIgual, New TValue(pMunic))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' On a failed query the message is both logged and kept in _MsgError. The
                ' exception path does the same, but it logs under the exception source instead of
                ' "Existe".
                Save_Msg(Me, Query.MSG_Error, "Existe")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
