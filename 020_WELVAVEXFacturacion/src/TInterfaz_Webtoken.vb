' Stores and reads web token records in the Interfaz_Webtoken table, keyed by company and chain,
' through the TManagerTable base, which supplies the transaction connection, error message, data
' set and end-of-data flag. Insert writes the values held in Col. ListKey fetches the newest row
' matching the Emp_id and Cadena_Id already set in Col, then Record_Load copies that row back into
' Col. List, Modify and Remove return True without querying the database.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES


Public Class TInterfaz_Webtoken
    Inherits TManagerTable


    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Private _Cols As TRegInterfaz_Webtoken = New TRegInterfaz_Webtoken

    Public Property Col() As TRegInterfaz_Webtoken
        Get
            Return _Cols
        End Get
        Set(value As TRegInterfaz_Webtoken)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim LvInsert As New TInsert(_Transaccion.Conexion)
            LvInsert.Table = "Interfaz_Webtoken"
            LvInsert.Into("Emp_Id", New TValue(_Cols.Emp_id))
            LvInsert.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            LvInsert.Into("Webtoken_Tipo", New TValue(_Cols.Tipo))
            LvInsert.Into("Webtoken_Token", New TValue(_Cols.Token))
            LvInsert.Into("Webtoken_Fec_Generacion", New TValue(_Cols.Fec_Generacion))
            ' Getdate() is passed as a TField rather than a TValue, so the update date comes from
            ' the database server's clock and _Cols.Fec_Actualizacion is ignored.
            LvInsert.Into("Webtoken_Fec_Actualizacion", New TField("Getdate()"))
            If LvInsert.Execute() Then
                Return True
            Else
                ' The builder's error text is copied so callers can read why False was returned.
                _MsgError = LvInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function


    Public Overrides Function ListKey() As Boolean
        Try
            Dim LvQueryKey As New TQuery(_Transaccion.Conexion)
            ' Together with the descending order on Consecutivo, only the highest-numbered row for
            ' the pair comes back; for example, rows numbered 3 and 7 yield row 7.
            LvQueryKey.Top = 1
            LvQueryKey.Selected(New TField("Consecutivo"))
            LvQueryKey.Selected(New TField("A", "Emp_Id"))
            LvQueryKey.Selected(New TField("A", "Cadena_Id"))
            LvQueryKey.Selected(New TField("A", "Webtoken_Tipo"))
            LvQueryKey.Selected(New TField("A", "Webtoken_Token"))
            LvQueryKey.Selected(New TField("A", "Webtoken_Fec_Generacion"))
            LvQueryKey.Selected(New TField("A", "Webtoken_Fec_Actualizacion"))
            LvQueryKey.From(New TFrom("Interfaz_Webtoken", "A", True))
            LvQueryKey.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            LvQueryKey.Where(New TField("A", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            LvQueryKey.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Descendente)
            If LvQueryKey.Open() Then
                If LvQueryKey.RowCount > 0 Then
                    _Eof = False
                    ' The set is cleared first so that Record_Load finds this result at Tables(0).
                    Clear()
                    _Data.Tables.Add(LvQueryKey.Data)
                    Record_Load()
                    ListKey = True
                Else
                    ' A missing row is reported as False with an empty message. Col is reset so
                    ' that values from an earlier load do not linger.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Metodos.Save_Msg(Me, LvQueryKey.MSG_Error, "ListKey")
                ListKey = False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        ' Insert does not call this.
        Return 0
    End Function

    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        ' Only the first row is read. Consecutivo is selected but not copied into Col.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = CInt(.Item("Emp_Id"))
            _Cols.Cadena_Id = CInt(.Item("Cadena_Id"))
            _Cols.Tipo = CStr(.Item("Webtoken_Tipo"))
            _Cols.Token = CStr(.Item("Webtoken_Token"))
            _Cols.Fec_Generacion = CDate(.Item("Webtoken_Fec_Generacion"))
            _Cols.Fec_Actualizacion = CDate(.Item("Webtoken_Fec_Actualizacion"))
        End With


    End Sub

End Class
