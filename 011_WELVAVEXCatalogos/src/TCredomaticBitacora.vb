' Keeps a log of card-processor operations in the Credomatic_Bitacora_DLL table, using the
' connection of the transaction held by the TManagerTable base. Insert writes a pending row
' (Estado "PE") from the Col register. When Col.Type is "void", Insert first copies the operation
' and card number of the matching "auth" row into that register. Modify later fills in the
' response fields of the unanswered row and marks it "RE". Insertar_DLL writes a complete row in
' one step, and every method reports failure by logging through Save_Msg, storing _MsgError and
' returning False rather than throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TCredomaticBitacora : Inherits TManagerTable
    ''' <summary>
    ''' Row values shared by all methods; Obtener_Operacion_NumberCard_Auth writes into it, so after
    ''' a void Insert the Col property shows the looked-up Operacion_Id and NumberCard.
    ''' </summary>
    Private _Cols As New TRegCredomaticBitacora
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegCredomaticBitacora
        Get
            Return _Cols
        End Get
        Set(pcols As TRegCredomaticBitacora)
            _Cols = pcols
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' Only a Type equal to "void" triggers the lookup; its Boolean result is ignored, so
            ' when no auth row matches, Insert goes on with the Operacion_Id and NumberCard
            ' already in Col.
            If _Cols.Type = "void" Then
                Me.Obtener_Operacion_NumberCard_Auth()
            End If

            Dim lSubpMark As New TInsert(_Transaccion.Conexion)
            lSubpMark.Table = "Credomatic_Bitacora_DLL"
            lSubpMark.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            lSubpMark.Into("Operacion_Id", New TValue(_Cols.Operacion_Id))
            lSubpMark.Into("IpAddress", New TValue(_Cols.IpAddress))
            lSubpMark.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            lSubpMark.Into("Type", New TValue(_Cols.Type))
            lSubpMark.Into("Time", New TValue(_Cols.Time))
            lSubpMark.Into("NumberCard", New TValue(_Cols.NumberCard))
            lSubpMark.Into("Amount", New TValue(_Cols.Amount))
            lSubpMark.Into("Order_Id", New TValue(_Cols.Order_Id))
            lSubpMark.Into("Transaction_Id", New TValue(_Cols.Transaction_Id))
            ' New rows always start as "PE"; Modify moves them to "RE", and response columns are
            ' left out here so Modify can fill them later.
            lSubpMark.Into("Estado", New TValue("PE"))
            lSubpMark.Into("Bitacora_Fec_Actualizacion", New TValue(Now()))

            If lSubpMark.Execute() Then
                Return True
            Else
                ' The builder's error is logged under the fixed name "Insert" and also kept in
                ' _MsgError for the caller to read after a False result.
                Save_Msg(Me, lSubpMark.MSG_Error, "Insert")
                _MsgError = lSubpMark.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Grabar Mensaje
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Completes a row written by Insert: it writes the response columns, Hash, Time and
    ''' Transaction_Id, and leaves columns such as Amount and NumberCard as they were.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim lSubpUpdate As New TUpdate(_Transaccion.Conexion)
            lSubpUpdate.Table = "Credomatic_Bitacora_DLL"
            lSubpUpdate.SetValue("Hash", New TValue(_Cols.Hash))
            lSubpUpdate.SetValue("Time", New TValue(_Cols.Time))
            lSubpUpdate.SetValue("Response", New TValue(_Cols.Response))
            lSubpUpdate.SetValue("Response_Text", New TValue(_Cols.Response_Text))
            lSubpUpdate.SetValue("Response_Code", New TValue(_Cols.Response_Code))
            lSubpUpdate.SetValue("Auth_Code", New TValue(_Cols.Auth_Code))
            lSubpUpdate.SetValue("Transaction_Id", New TValue(_Cols.Transaction_Id))

            lSubpUpdate.SetValue("Estado", New TValue("RE"))
            lSubpUpdate.SetValue("Bitacora_Fec_Actualizacion", New TValue(Now()))

            ' The target row is picked by Type and Order_Id and by Response still being 0, so a
            ' row that already holds a non-zero Response does not match a second Modify.
            lSubpUpdate.Where(New TField("Type"), OperadoresFiltros.Igual, New TValue(_Cols.Type))

            lSubpUpdate.Where(New TField("Order_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Order_Id))
            lSubpUpdate.Where(New TField("Response"), OperadoresFiltros.Igual, New TValue(0))

            If lSubpUpdate.Execute() Then
                Return True
            Else
                Save_Msg(Me, lSubpUpdate.MSG_Error, "Modify")
                _MsgError = lSubpUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Grabar Mensaje
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delete, key lookup and listing are not supported by this class and throw if called.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ListKey() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Looks up the original authorization for the same Autorizador_Id, Order_Id and
    ''' Transaction_Id, and copies its Operacion_Id and NumberCard into _Cols; it returns True only
    ''' when a row was found and copied.
    ''' </summary>
    Public Function Obtener_Operacion_NumberCard_Auth() As Boolean
        Try
            Dim lQeryTable As New TQuery(_Transaccion.Conexion)

            With lQeryTable
                .Selected(New TField("Operacion_Id"))
                .Selected(New TField("NumberCard"))

                .From(New TFrom("Credomatic_Bitacora_DLL", True))

                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Type"), OperadoresFiltros.Igual, New TValue("auth"))
                .Where(New TField("Order_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Order_Id))
                .Where(New TField("Transaction_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Transaction_Id))


                If .Open() Then
                    ' If several auth rows match, only the first returned row is used, and the
                    ' query sets no order.
                    If .RowCount > 0 Then
                        ' A DBNull in either column makes CInt or CStr throw; the Catch below
                        ' turns that into a False result with _MsgError set.
                        Dim lOperacion_Id As Integer = CInt(lQeryTable.Data.Rows(0)("Operacion_Id"))
                        Dim lNumberCard As String = CStr(lQeryTable.Data.Rows(0)("NumberCard"))
                        _Cols.Operacion_Id = lOperacion_Id
                        _Cols.NumberCard = lNumberCard
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Save_Msg(Me, lQeryTable.MSG_Error, "Obtener_Operacion_NumberCard_Auth")
                    _MsgError = lQeryTable.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Insert, writes every column, including Estado and the response fields, straight from
    ''' Col, with no void lookup and no fixed "PE" state.
    ''' </summary>
    Public Function Insertar_DLL() As Boolean
        Try
            Dim lSubpMark As New TInsert(_Transaccion.Conexion)
            lSubpMark.Table = "Credomatic_Bitacora_DLL"
            lSubpMark.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            lSubpMark.Into("Operacion_Id", New TValue(_Cols.Operacion_Id))
            lSubpMark.Into("IpAddress", New TValue(_Cols.IpAddress))
            lSubpMark.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            lSubpMark.Into("Type", New TValue(_Cols.Type))
            lSubpMark.Into("Hash", New TValue(_Cols.Hash))
            lSubpMark.Into("Time", New TValue(_Cols.Time))
            lSubpMark.Into("NumberCard", New TValue(_Cols.NumberCard))
            lSubpMark.Into("Amount", New TValue(_Cols.Amount))
            lSubpMark.Into("Response", New TValue(_Cols.Response))
            lSubpMark.Into("Response_Text", New TValue(_Cols.Response_Text))
            lSubpMark.Into("Response_Code", New TValue(_Cols.Response_Code))
            lSubpMark.Into("Order_Id", New TValue(_Cols.Order_Id))
            lSubpMark.Into("Auth_Code", New TValue(_Cols.Auth_Code))
            lSubpMark.Into("Transaction_Id", New TValue(_Cols.Transaction_Id))
            lSubpMark.Into("Estado", New TValue(_Cols.Estado))
            lSubpMark.Into("Bitacora_Fec_Actualizacion", New TValue(Now()))
            lSubpMark.Into("Transaction_Identifier", New TValue(_Cols.Transaction_Identifier))
            lSubpMark.Into("Approved", New TValue(_Cols.Approved))

            ' A failed Execute is rethrown as an exception so the single Catch handles builder
            ' errors and runtime errors the same way, logging both under "Insertar_DLL".
            If Not lSubpMark.Execute() Then
                Throw New Exception(lSubpMark.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_DLL")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The base hooks for the next identity and for loading a record are not supported here and
    ''' throw if the base class calls them.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Throw New NotImplementedException()
    End Function

    Protected Overrides Sub Record_Load()

        Throw New NotImplementedException()
    End Sub

End Class
