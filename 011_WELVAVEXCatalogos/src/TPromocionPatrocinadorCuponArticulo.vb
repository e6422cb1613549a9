' Keeps the Promocion_Patrocinador_Cupon_Articulo rows, each tying an article and its multiplier
' factor to a sponsor coupon promotion. The caller fills Col, then Insert writes a row and reads
' its database-assigned identity back into Col.Id. Remove logs the deletion in Bit_Tabla_Borrar
' before deleting the row by Id and promotion. Lista returns the promotion's articles with their
' names joined from Articulo. Eliminar_Articulos_X_Promocion applies the same log-then-delete
' pattern to every Promocion_Cupon_Articulo row of one company and promotion. All statements run
' on the inherited _Transaccion connection, and the catch blocks report errors through Save_Msg
' and _MsgError and return False or Nothing.
Imports WELVAVEX.AccesoTablas
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros

Public Class TPromocionPatrocinadorCuponArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Private _Cols As New TRegPromocionPatrocinadorCuponArticulo
    Public Sub New(ByVal pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As WELVAVEX.AccesoTablas.TRegPromocionPatrocinadorCuponArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegPromocionPatrocinadorCuponArticulo)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            Dim InS As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            With InS
                .Table = "Promocion_Patrocinador_Cupon_Articulo"
                ' Col.Promocion_Id goes into the Promocion_Patrocinador_Cupon_Id column; the row's
                ' own Id is not sent and is read back after the insert.
                .Into("Promocion_Patrocinador_Cupon_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))
                .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Into("Factor_Multiplicador", New WELVAVEX.AccesoDatos.TValue(_Cols.Factor_Multiplicador))
                .Into("Promocion_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now()))

                If .Execute Then
                    Dim qry As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                    ' @@IDENTITY reports the last identity value this connection generated.
                    qry.Selected(New WELVAVEX.AccesoDatos.TField("@@IDENTITY"))
                    ' If this read fails, Insert returns False.
                    If qry.Open Then
                        ' The single selected value sits at row 0, column 0; if CInt cannot
                        ' convert it, the exception is caught below and Insert returns False.
                        _Cols.Id = CInt(qry.Data.Rows(0).Item(0))
                    Else
                        Throw New Exception(qry.MSG_Error)
                    End If
                    Return True
                Else
                    ' Throwing routes the error into the catch, so it is logged with "Insert" as
                    ' context like the identity read failure.
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), "Insert")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The log row in Bit_Tabla_Borrar is written first, and a failed log insert throws before the
    ''' delete runs. Both statements share the _Transaccion connection, so whether a failed delete
    ''' leaves the log row behind depends on how the caller commits or rolls back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim InS As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            With InS
                .Table = "Bit_Tabla_Borrar"
                .Into("Tabla_Nombre", New WELVAVEX.AccesoDatos.TValue("Promocion_Patrocinador_Cupon_Articulo"))
                .Into("Consecutivo", New WELVAVEX.AccesoDatos.TValue(_Cols.Id))
                .Into("Tabla_Fec_Borra", New WELVAVEX.AccesoDatos.TValue(Now()))
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            Dim Del As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            With Del
                .Table = "Promocion_Patrocinador_Cupon_Articulo"

                ' A row is deleted only when both its Id and its promotion match Col, so Col.Id
                ' and Col.Promocion_Id must both be set.
                .Where(New WELVAVEX.AccesoDatos.TField("Promocion_Patrocinador_Cupon_Articulo_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Promocion_Patrocinador_Cupon_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))


                If .Execute Then
                    Return True
                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If


            End With


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source())
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), ex.Source())
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(pParam As AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), "List")
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns the articles of Col.Promocion_Id. The inner join leaves out any row whose
    ''' Articulo_Id has no Articulo record. Gives an empty list when nothing matches and Nothing on
    ''' a query error.
    ''' </summary>
    Public Function Lista() As List(Of WELVAVEX.AccesoTablas.TRegPromocionPatrocinadorCuponArticulo)
        Try
            Dim Resultado As New List(Of WELVAVEX.AccesoTablas.TRegPromocionPatrocinadorCuponArticulo)

            ' The join condition compares column B.Articulo_Id with column A.Articulo_Id, because
            ' the right side is a TField rather than a TValue.
            Dim Join = New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.INNER, "Articulo", "B", True)
            With Join
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            End With

            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With Q
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Patrocinador_Cupon_Articulo_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Patrocinador_Cupon_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factor_Multiplicador"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Promocion_Patrocinador_Cupon_Articulo", "A", True))
                .From(Join)

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Patrocinador_Cupon_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

                If .Open Then


                    Resultado = (From DataRow As Object In .Data.Rows
                                 Select New WELVAVEX.AccesoTablas.TRegPromocionPatrocinadorCuponArticulo With {
                                     .Articulo_Nombre = DataRow("Articulo_Nombre"),
                                       .Id = DataRow("Promocion_Patrocinador_Cupon_Articulo_Id"),
                                        .Articulo_Id = DataRow("Articulo_Id"),
                                       .Promocion_Id = DataRow("Promocion_Patrocinador_Cupon_Id"),
                                       .Factor_Multiplicador = DataRow("Factor_Multiplicador")
                                 }).ToList

                Else
                    Throw New Exception(.MSG_Error)
                End If

                Return Resultado
            End With


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works on Promocion_Cupon_Articulo, a different table from the one Insert and Remove use. It
    ''' matches Emp_Id and Col.Promocion_Id against Promocion_Cupon_Id and affects all matching rows
    ''' at once.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Promocion() As Boolean
        Try


            Dim InS As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            With InS
                .Table = "Bit_Tabla_Borrar"
                .Into("Tabla_Nombre", New WELVAVEX.AccesoDatos.TValue("Promocion_Cupon_Articulo"))
                ' Consecutivo is a TField, not a TValue, so together with the From and Where below
                ' it copies each matching row's own Consecutivo. For example, three matching rows
                ' give three log rows, and the delete then removes those three.
                .Into("Consecutivo", New WELVAVEX.AccesoDatos.TField("Consecutivo"))
                .Into("Tabla_Fec_Borra", New WELVAVEX.AccesoDatos.TValue(Now()))

                .From(New WELVAVEX.AccesoDatos.TFrom("Promocion_Cupon_Articulo", True))
                .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Promocion_Cupon_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            Dim Del As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            With Del
                .Table = "Promocion_Cupon_Articulo"
                .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("Promocion_Cupon_Id"), Filtros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Promocion_Id))

                If .Execute Then
                    Return True
                Else

                    ' The context label is "Remove" here as well, so logged messages from this
                    ' method and from Remove carry the same label.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message(), "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()

        ' Resets Col through its Initialize method.
        _Cols.Initialize()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        ' Insert in this class never calls this. The new row's Id comes from @@IDENTITY
        ' instead.
        Return 1
    End Function
End Class
