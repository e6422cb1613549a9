' Keeps the articles of one coupon promotion in Promocion_Cupon_Articulo. Insert adds one article
' row from Col, while Remove works on the whole promotion. Reads go through Consulta, which builds
' the query on Col.Emp_Id and Col.Promocion_Id, and Registro, which turns one DataRow into a
' record. ListKey stores the query result in the inherited _Data and lets Record_Load copy its
' first row into _Cols. Lista maps every row instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' The articles of a coupon promotion in Promocion_Cupon_Articulo, with the promotion's terms for
''' each (discount, percentage, amount, base and free pieces). A promotion is named by Emp_Id and
''' Promocion_Id (Promocion_Cupon_Id in the table).
''' </summary>
Public Class TPromoCupoArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Holds the key that Consulta filters on and, after ListKey, the loaded row. Record_Load
    ''' replaces this object with a new record rather than filling it.
    ''' </summary>
    Private _Cols As New TRegPromoCuponArticulo

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegPromoCuponArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegPromoCuponArticulo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            ' The With block keeps the builder only for its span, so MSG_Error is read inside the
            ' block before the method returns.
            With New TInsert(_Transaccion.Conexion)
                .Table = "Promocion_Cupon_Articulo"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                ' Col.Promocion_Id maps to the column Promocion_Cupon_Id. Consulta filters on it
                ' and Registro reads it back under the same mapping.
                .Into("Promocion_Cupon_Id", New TValue(_Cols.Promocion_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Promocion_Cupon_Descuento", New TValue(_Cols.Descuento))
                .Into("Promocion_Cupon_Porcentaje", New TValue(_Cols.Porcentaje))
                .Into("Promocion_Cupon_Monto", New TValue(_Cols.Monto))
                .Into("Promocion_Cupon_Piezas_Base", New TValue(_Cols.PiezaBase))
                .Into("Promocion_Cupon_Piezas_Nocobradas", New TValue(_Cols.PiezaNoCobrada))
                ' Consecutivo is not written here; Consulta only reads it back, and Registro
                ' copies it into the record when it is not null.
                .Into("Promocion_Fec_Actualizacion", New TValue(Now))
                If .Execute Then Return True
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every article of the promotion in Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(_Transaccion.Conexion)
                .Table = "Promocion_Cupon_Articulo"
                ' No Articulo_Id condition is applied: company and promotion alone filter the
                ' delete, so every article row of the promotion is removed in one statement.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
                If .Execute Then Return True
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the first article row of the promotion in Col. False when it has none (Eof set) or on
    ''' error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As TQuery = Consulta()
            If Qry.Open Then
                ' RowCount is checked before Clear. A promotion with no articles therefore leaves
                ' _Data as it was, while Initialize resets _Cols.
                If Qry.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0), so this query's table must be the first one in
                    ' _Data; Clear runs before the Add for that reason.
                    _Data.Tables.Add(Qry.Data)
                    ' Only the first row reaches _Cols. Consulta sets no order, so when a
                    ' promotion has several articles, which one loads depends on the order the
                    ' rows come back in.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every article of the promotion in Col. An empty list when none, Nothing on error.
    ''' </summary>
    Public Function Lista() As List(Of TRegPromoCuponArticulo)
        Try
            Dim Qry As TQuery = Consulta()
            ' A failed Open is turned into an exception so the Catch logs it and answers Nothing.
            ' An Open that returns no rows gives an empty list instead.
            If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
            ' Each row goes through Registro, the same mapping ListKey uses through Record_Load,
            ' so both reads fill records alike.
            Return (From Fila As DataRow In Qry.Data.Rows Select Registro(Fila)).ToList
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the query but does not open it; ListKey and Lista each call Open on the returned
    ''' object. Only company and promotion filter the rows, and no ordering is set.
    ''' </summary>
    Private Function Consulta() As TQuery
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Id"))
        Qry.Selected(New TField("A", "Articulo_Id"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Descuento"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Porcentaje"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Monto"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Piezas_Base"))
        Qry.Selected(New TField("A", "Promocion_Cupon_Piezas_Nocobradas"))
        Qry.Selected(New TField("A", "Promocion_Fec_Actualizacion"))
        Qry.Selected(New TField("A", "Consecutivo"))
        Qry.From(New TFrom("Promocion_Cupon_Articulo", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Qry.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Id))
        Return Qry
    End Function

    Private Function Registro(ByVal Fila As DataRow) As TRegPromoCuponArticulo
        Dim Reg As New TRegPromoCuponArticulo
        ' Initialize runs before the optional fields are read. A field whose column is null keeps
        ' whatever Initialize set, rather than DBNull.
        Reg.Initialize()
        Reg.Emp_Id = CInt(Fila("Emp_Id"))
        Reg.Promocion_Id = CInt(Fila("Promocion_Cupon_Id"))
        ' Articulo_Id is read as text (CStr), while Emp_Id and Promocion_Id go through CInt; none
        ' of the three is checked for null.
        Reg.Articulo_Id = CStr(Fila("Articulo_Id"))
        If Not IsDBNull(Fila("Promocion_Cupon_Descuento")) Then Reg.Descuento = Fila("Promocion_Cupon_Descuento")
        If Not IsDBNull(Fila("Promocion_Cupon_Porcentaje")) Then Reg.Porcentaje = Fila("Promocion_Cupon_Porcentaje")
        If Not IsDBNull(Fila("Promocion_Cupon_Monto")) Then Reg.Monto = Fila("Promocion_Cupon_Monto")
        If Not IsDBNull(Fila("Promocion_Cupon_Piezas_Base")) Then Reg.PiezaBase = Fila("Promocion_Cupon_Piezas_Base")
        If Not IsDBNull(Fila("Promocion_Cupon_Piezas_Nocobradas")) Then Reg.PiezaNoCobrada = Fila("Promocion_Cupon_Piezas_Nocobradas")
        If Not IsDBNull(Fila("Promocion_Fec_Actualizacion")) Then Reg.Fecha_Actualizacion = Fila("Promocion_Fec_Actualizacion")
        If Not IsDBNull(Fila("Consecutivo")) Then Reg.Consecutivo = Fila("Consecutivo")
        Return Reg
    End Function

    Protected Overrides Sub Record_Load()
        ' Reads row 0 of table 0 with no bounds check. ListKey calls it only after confirming
        ' RowCount > 0 and adding the query table first.
        _Cols = Registro(_Data.Tables(0).Rows(0))
    End Sub

End Class
