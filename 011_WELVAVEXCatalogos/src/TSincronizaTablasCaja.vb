' Reads and resets per-register rows of PV_Sincroniza_Tablas_Caja, keyed by the Emp_Id, Suc_Id and
' Caja_Id held in the Col record. Callers fill Col before calling either method, since both build
' their filters from it. Lista_Tablas_X_Caja returns every table row for that key, while
' ForzarSincronizacionTabla also uses Tabla_Nombre to rewrite the sync date of a single row. On
' failure both store the message in _MsgError after passing it to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TSincronizaTablasCaja
    Inherits TManagerTable
    Dim _Cols As TRegSincronizaTablasCaja

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        ' Col starts as an empty record, so the methods can read its keys even before the caller
        ' assigns one.
        _Cols = New TRegSincronizaTablasCaja
    End Sub

    Public Property Col As TRegSincronizaTablasCaja
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSincronizaTablasCaja)
            _Cols = value
        End Set
    End Property

    Public Function Lista_Tablas_X_Caja() As List(Of TRegSincronizaTablasCaja)
        Dim Qy As TQuery
        Dim Lista As New List(Of TRegSincronizaTablasCaja)
        Try
            Qy = New TQuery(Me._Transaccion.Conexion)
            Qy.Selected(New TField("Emp_id"))
            Qy.Selected(New TField("Suc_id"))
            Qy.Selected(New TField("Caja_id"))
            Qy.Selected(New TField("Tabla_Nombre"))
            Qy.Selected(New TField("Tabla_Fec_Sincroniza"))
            Qy.From(New TFrom("PV_Sincroniza_Tablas_Caja", True))
            Qy.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TField(CStr(Me._Cols.Emp_Id)))
            Qy.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TField(CStr(Me._Cols.Suc_Id)))
            Qy.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TField(CStr(Me._Cols.Caja_Id)))

            If Qy.Open Then
                ' With no matching rows, Lista stays the empty list made above, so an empty result
                ' differs from the Nothing returned on failure.
                If Qy.RowCount > 0 Then
                    Lista = (From A In Qy.Data.Rows
                             Select (New TRegSincronizaTablasCaja With {.Emp_Id = A("Emp_id"), .Suc_Id = A("Suc_id"), .Caja_Id = A("Caja_id"), .Fecha_Sincroniza = A("Tabla_Fec_Sincroniza"), .Tabla_Nombre = A("Tabla_Nombre")})).ToList
                End If
            Else
                ' A failed Open logs the query error, copies it to _MsgError and returns Nothing
                ' instead of a list.
                Call Save_Msg(Me, Qy.MSG_Error, "Lista_Tablas_X_Caja")
                Me._MsgError = Qy.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
        Return Lista
    End Function

    Public Function ForzarSincronizacionTabla() As Boolean
        Dim resultado As Boolean = True
        Dim upd As TUpdate


        Try
            upd = New TUpdate(Me._Transaccion.Conexion)
            upd.Table = "PV_Sincroniza_Tablas_Caja"

            ' SetValue
            upd.SetValue("Tabla_Fec_Sincroniza", New TValue(New Date(1900, 1, 1)))

            ' Where
            upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            upd.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            ' The Tabla_Nombre filter narrows the update to one table's row for this register.
            upd.Where(New TField("Tabla_Nombre"), OperadoresFiltros.Igual, New TValue(Me._Cols.Tabla_Nombre))

            ' Execute reports success as a Boolean, and False leads to the error branch, which
            ' logs upd.MSG_Error.
            resultado = upd.Execute()
            If resultado = False Then
                Call Save_Msg(Me, upd.MSG_Error, "ForzarSincronizacionTabla")
                Me._MsgError = upd.MSG_Error
                resultado = False
            Else

                resultado = True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            resultado = False
        End Try
        Return resultado
    End Function

End Class
