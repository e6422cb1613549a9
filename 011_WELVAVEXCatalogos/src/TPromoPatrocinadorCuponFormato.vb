' Stores and reads the coupon layout of a sponsor promotion: a header, two sections, a footer and
' an image path, all in table Promocion_Patrocinador_Cupon_Formato. Every method reads or writes
' the shared _Cols record, so callers set its keys before calling and read the result from it
' afterwards. Insert adds a row and writes the generated key back to _Cols.Id. Modify updates the
' text fields. Insert_Imagen_Logo changes only the image path. ListKey loads the row for
' _Cols.Promocion_Id back into _Cols through Record_Load. Every failure is logged with Save_Msg,
' copied to _MsgError and reported as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TPromoPatrocinadorCuponFormato
    Inherits TManagerTable
    ''' <summary>
    ''' Holds both the input and the output of each operation. Callers can swap it through Col, and
    ''' the next call works on whatever record is set there.
    ''' </summary>
    Private _Cols As TRegPromocionPatrocinadorCuponFormato

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPromocionPatrocinadorCuponFormato
    End Sub

    Public Property Col() As TRegPromocionPatrocinadorCuponFormato
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinadorCuponFormato)
            _Cols = value
        End Set
    End Property

#Region "Base"

    ''' <summary>
    ''' Writes every column from _Cols except the row key, then fetches the generated key on the
    ''' same connection. The fetch must come right after Execute so that the identity value belongs
    ''' to this insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _iQuery As New TInsert(_Transaccion.Conexion)

            _iQuery.Table = "Promocion_Patrocinador_Cupon_Formato"
            ' The record's Promocion_Id goes into the Promocion_Patrocinador_Cupon_Id column,
            ' which is the promotion link that Modify, ListKey and Insert_Imagen_Logo filter on.
            _iQuery.Into("Promocion_Patrocinador_Cupon_Id", New TValue(_Cols.Promocion_Id))
            _iQuery.Into("Cupon_Encabezado", New TValue(_Cols.Cupon_Encabezado))
            _iQuery.Into("Cupon_Seccion1", New TValue(_Cols.Cupon_Seccion1))
            _iQuery.Into("Cupon_Seccion2", New TValue(_Cols.Cupon_Seccion2))
            _iQuery.Into("Cupon_PiePagina", New TValue(_Cols.Cupon_PiePagina))
            _iQuery.Into("Cupon_Imagen_Path", New TValue(_Cols.Cupon_Imagen_Path))
            ' Now is the application machine's clock. Modify and Insert_Imagen_Logo stamp the same
            ' column with the database server's Getdate() instead.
            _iQuery.Into("Promocion_Fec_Actualizacion", New TValue(Now))
            If _iQuery.Execute Then
                Dim _Qid As New TQuery(_Transaccion.Conexion)
                ' @@IDENTITY gives the last identity value this connection generated.
                _Qid.Selected(New TField("@@IDENTITY"))
                If _Qid.Open Then
                    _Cols.Id = _Qid.Data.Rows(0).Item(0)
                Else
                    Throw New Exception(_Qid.MSG_Error)
                End If
                Return True
            Else
                Throw New Exception(_iQuery.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the four text fields and the timestamp only when both the row key and the promotion
    ''' link match _Cols. A mismatched pair therefore changes nothing. The image path is left alone
    ''' here and changes only through Insert_Imagen_Logo.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _uQuery As New TUpdate(_Transaccion.Conexion)

            _uQuery.Table = "Promocion_Patrocinador_Cupon_Formato"

            _uQuery.SetValue("Cupon_Encabezado", New TValue(_Cols.Cupon_Encabezado))
            _uQuery.SetValue("Cupon_Seccion1", New TValue(_Cols.Cupon_Seccion1))
            _uQuery.SetValue("Cupon_Seccion2", New TValue(_Cols.Cupon_Seccion2))
            _uQuery.SetValue("Cupon_PiePagina", New TValue(_Cols.Cupon_PiePagina))
            _uQuery.SetValue("Promocion_Fec_Actualizacion", New TField("Getdate()"))

            _uQuery.Where(New TField("Promocion_Patrocinador_Cupon_Formato_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            _uQuery.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If Not _uQuery.Execute Then
                Throw New Exception(_uQuery.MSG_Error)
            Else
                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try

            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks the layout up by _Cols.Promocion_Id alone and loads the first returned row into _Cols.
    ''' When nothing matches, it sets _Eof, resets _Cols and returns False with the message "No hay
    ''' datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            _Qry.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Formato_Id"))
            _Qry.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id"))
            _Qry.Selected(New TField("A", "Cupon_Encabezado"))
            _Qry.Selected(New TField("A", "Cupon_Seccion1"))
            _Qry.Selected(New TField("A", "Cupon_Seccion2"))
            _Qry.Selected(New TField("A", "Cupon_PiePagina"))
            _Qry.Selected(New TField("A", "Cupon_Imagen_Path"))

            _Qry.From(New TFrom("Promocion_Patrocinador_Cupon_Formato", "A", True))
            _Qry.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Qry.Data)

                    Call Record_Load()
                    ' Assigning the function name and then leaving the Try block makes the
                    ' function return True.
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal pParam As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Updates an existing row and never adds one. It sets the image path and the server timestamp
    ''' on every row linked to _Cols.Promocion_Id, whatever their row keys are.
    ''' </summary>
    Public Function Insert_Imagen_Logo() As Boolean
        Try
            Dim _uQuery As New TUpdate(_Transaccion.Conexion)

            With _uQuery
                .Table = "Promocion_Patrocinador_Cupon_Formato"

                .SetValue("Cupon_Imagen_Path", New TValue(_Cols.Cupon_Imagen_Path))
                .SetValue("Promocion_Fec_Actualizacion", New TField("", "GetDate()"))

                .Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))

            End With

            If Not _uQuery.Execute Then
                Throw New Exception(_uQuery.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert_Imagen_Logo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads row 0 of the first table in _Data, so it depends on ListKey having just filled _Data.
    ''' _Cols is reinitialised first, so no field from a previous record survives.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Promocion_Patrocinador_Cupon_Formato_Id")
            _Cols.Promocion_Id = .Item("Promocion_Patrocinador_Cupon_Id")
            _Cols.Cupon_Encabezado = .Item("Cupon_Encabezado")
            _Cols.Cupon_Seccion1 = .Item("Cupon_Seccion1")
            _Cols.Cupon_Seccion2 = .Item("Cupon_Seccion2")
            _Cols.Cupon_PiePagina = .Item("Cupon_PiePagina")
            _Cols.Cupon_Imagen_Path = .Item("Cupon_Imagen_Path")
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


End Class
