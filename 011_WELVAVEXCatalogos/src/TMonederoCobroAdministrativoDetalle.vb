' Maps rows of the Monedero_Cobro_Administrativo_Detalle table, keyed by Emp_Id, Cobro_Id and
' Monedero_Id, to and from a TRegMonederoCobroAdministrativoDetalle record held in Col. Callers
' fill Col with the key values, then call Insert, Modify, Remove, ListKey, List or Lista, each of
' which builds a statement on the connection of _Transaccion from those values. ListKey keeps the
' matching row in _Data and copies it back into Col through Record_Load. List keeps the rows in
' _Data and resets Col. Failures are logged with Save_Msg, stored in _MsgError and reported as
' False (Nothing for Lista) rather than thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TMonederoCobroAdministrativoDetalle
	Inherits TManagerTable


    ''' <summary>
    ''' The one record object that every statement reads its key values from and that Record_Load
    ''' writes into; setting Col swaps in a new object, so references to the old one stop seeing
    ''' loads.
    ''' </summary>
    Dim _Cols As New TRegMonederoCobroAdministrativoDetalle

    Public Property Col() As TRegMonederoCobroAdministrativoDetalle
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegMonederoCobroAdministrativoDetalle)
                _Cols = value
            End Set
        End Property


        ''' <summary>
        ''' The connection goes to TManagerTable; the methods below build their statements on
        ''' _Transaccion.Conexion rather than on pConexion directly.
        ''' </summary>
        Public Sub New(pConexion As Acceso_Generico)
            MyBase.New(pConexion)

        End Sub


        Public Overrides Function Insert() As Boolean
            Try
                Dim Cmd As New TInsert(_Transaccion.Conexion)
                Cmd.Table = "Monedero_Cobro_Administrativo_Detalle"

                Cmd.Into("Emp_Id", New TValue(_Cols.Emp_id))
                Cmd.Into("Cobro_Id", New TValue(_Cols.Cobro_Id))
                Cmd.Into("Monedero_Id", New TValue(_Cols.Monedero_Id))
                ' Fec_Actualizacion is stamped with the calling machine's local clock (Now), not a
                ' database time, and is the only column written besides the key.
                Cmd.Into("Fec_Actualizacion", New TValue(Now))
                ' A False from Execute is a reported failure, separate from an exception; both
                ' paths end in Save_Msg, _MsgError and a False result, so callers check the return
                ' value and then read the message.
                If Cmd.Execute() Then

                    Return True
                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Insert")
                    _MsgError = Cmd.MSG_Error
                    Return False
                End If
            Catch ex As System.Exception
                ' ex.Source is passed where the other branch passes the method name, so exception
                ' log entries name the throwing source rather than Insert.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
    End Function

    Public Overrides Function Modify() As Boolean

            Try
                Dim Cmd As New TUpdate(_Transaccion.Conexion)
                Cmd.Table = "Monedero_Cobro_Administrativo_Detalle"

                ' Only the timestamp is set; the three key columns appear solely in the WHERE, so
                ' the key values on the row stay as they are. True means Execute succeeded, and
                ' the number of matched rows is not checked.
                Cmd.SetValue("Fec_Actualizacion", New TValue(Now))
                Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Cmd.Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))
                Cmd.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If Cmd.Execute() Then

                    Return True

                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Modify")
                    _MsgError = Cmd.MSG_Error
                    Return False

                End If

            Catch ex As System.Exception

                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

    End Function

    Public Overrides Function Remove() As Boolean

            Try

                Dim Cmd As New TDelete(_Transaccion.Conexion)
                Cmd.Table = "Monedero_Cobro_Administrativo_Detalle"

                ' All three key parts are compared with equality, so only rows with that exact
                ' Emp_Id, Cobro_Id and Monedero_Id are deleted; the number of rows removed is not
                ' checked.
                Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Cmd.Where(New TField("Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))
                Cmd.Where(New TField("Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If Cmd.Execute() Then

                    Return True

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Remove")
                    _MsgError = Cmd.MSG_Error
                    Return False

                End If

            Catch ex As System.Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try

    End Function

    ''' <summary>
    ''' Looks up a row by the full key. With Emp_Id 1, Cobro_Id 5 and Monedero_Id 9 and one matching
    ''' row, _Eof becomes False, Col is refilled and the result is True. With no match, _Eof is
    ''' True, _MsgError is "No hay datos", Col is reset and the result is False, so False alone does
    ''' not separate a missing row from a query error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
            Try

                Dim Qy As New TQuery(_Transaccion.Conexion)
                Qy.Selected(New TField("A", "Emp_Id"))
                Qy.Selected(New TField("A", "Cobro_Id"))
                Qy.Selected(New TField("A", "Monedero_Id"))
                Qy.From(New TFrom("Monedero_Cobro_Administrativo_Detalle", "A"))

                Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Qy.Where(New TField("A", "Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))
                Qy.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If Qy.Open Then

                    If Qy.RowCount > 0 Then
                        Me._Eof = False
                        Me.Clear()
                        ' Record_Load reads Tables(0).Rows(0), so it relies on this result being
                        ' the first table in _Data; Clear is called before the Add for that
                        ' reason.
                        Me._Data.Tables.Add(Qy.Data)
                        Record_Load()
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else

                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "ListKey")
                    _MsgError = Qy.MSG_Error
                    Return False
                End If
            Catch ex As System.Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
            Try

                Dim Qy As New TQuery(_Transaccion.Conexion)

                Qy.Selected(New TField("A", "Emp_Id"))
                Qy.Selected(New TField("A", "Cobro_Id"))
                Qy.Selected(New TField("A", "Monedero_Id"))
                Qy.From(New TFrom("Monedero_Cobro_Administrativo_Detalle", "A"))

                Qy.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Qy.Where(New TField("A", "Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))
                Qy.Where(New TField("A", "Monedero_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Monedero_Id))
                If Qy.Open Then

                    ' Unlike ListKey, an empty result still returns True and only _Eof marks it;
                    ' the rows stay in _Data while Col is reset, so callers read the result from
                    ' _Data.
                    Me._Eof = Qy.RowCount <= 0

                    Me.Clear()
                    Me._Data.Tables.Add(Qy.Data)

                    Me._MsgError = ""
                    Me._Cols.Initialize()

                    Return True

                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qy.MSG_Error, "List")
                    _MsgError = Qy.MSG_Error
                    Return False
                End If

            Catch ex As System.Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False

            End Try
    End Function

    ''' <summary>
    ''' Returns the rows for one Emp_Id and Cobro_Id as new record objects. It gives an empty list
    ''' when nothing matches and Nothing when Open fails or an exception is raised. It leaves _Data,
    ''' _Eof and Col untouched.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegMonederoCobroAdministrativoDetalle)
            Try

                Dim Qy As New TQuery(_Transaccion.Conexion)
                Dim List As List(Of TRegMonederoCobroAdministrativoDetalle) = New List(Of TRegMonederoCobroAdministrativoDetalle)

                Qy.Selected(New TField("A", "Emp_Id"))
                Qy.Selected(New TField("A", "Monedero_Id"))
                Qy.Selected(New TField("A", "Consecutivo"))

                Qy.From(New TFrom("Monedero_Cobro_Administrativo_Detalle", "A"))

                Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                Qy.Where(New TField("A", "Cobro_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cobro_Id))

                If Qy.Open Then

                    If Qy.RowCount > 0 Then

                        ' Only Emp_Id, Monedero_Id and Consecutivo are filled in each record, read
                        ' by column name from each DataRow and converted implicitly; an exception
                        ' here goes to the Catch and yields Nothing.
                        List = (From A In Qy.Data.Rows
                                Select New TRegMonederoCobroAdministrativoDetalle() With {
                                    .Emp_id = A("Emp_ID"),
                                    .Monedero_Id = A("Monedero_Id"),
                                    .Consecutivo = A("Consecutivo")
                                }).ToList

                    End If

                Else
                    List = Nothing
                End If

                Return List

            Catch ex As System.Exception
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return Nothing
            End Try
    End Function

    ''' <summary>
    ''' Initialize runs first so fields not copied from the row return to their initial values;
    ''' callers must have put at least one row into _Data.Tables(0), as ListKey does after checking
    ''' RowCount, or Rows(0) throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)

                _Cols.Emp_id = .Item("Emp_Id")
                _Cols.Cobro_Id = .Item("Cobro_Id")
                _Cols.Monedero_Id = .Item("Monedero_Id")
            End With

    End Sub

    ''' <summary>
    ''' Always returns 1; no identity value is read from the table here, and Insert writes only the
    ''' key values given in Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 1

    End Function



End Class
