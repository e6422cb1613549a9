' Maps rows of the Eco_Articulo_Atributo_Detalle table to one working record held in Col, which
' callers fill before calling Insert, Remove or ListaxArticuloAtributo. Each database method
' builds a query object on the current transaction's connection. On failure it logs the message,
' keeps it in the error field and returns False or Nothing. Inserta_Descripcion chains Remove and
' Insert through that same shared record to replace the rows of each listed attribute, so the
' order of assignments to it matters.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Xml.Serialization

Public Class TEcoArticuloAtributoDetalle
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Constructor"
    ''' <summary>
    ''' Working record shared by every method; Inserta_Descripcion overwrites its fields for each
    ''' list entry, so values a caller set beforehand do not survive that call.
    ''' </summary>
    Private _Cols As TRegEcoArticuloAtributoDetalle
    Public Property Col() As TRegEcoArticuloAtributoDetalle
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoArticuloAtributoDetalle)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' The working record starts as a new empty instance, so Col is not Nothing unless a caller
    ''' assigns Nothing.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoArticuloAtributoDetalle()
    End Sub
#End Region

#Region "Metodos Generador"
    Public Overrides Function Insert() As Boolean

        Try
            Dim Q1 As New TInsert(_Transaccion.Conexion)
            Q1.Table = "Eco_Articulo_Atributo_Detalle"
            Q1.Into("Articulo_Atributo_Id", New TValue(_Cols.Articulo_Atributo_Id))
            Q1.Into("Atributo_Detalle_Id", New TValue(_Cols.Atributo_Detalle_Id))
            Q1.Into("Valor", New TValue(_Cols.Valor))
            Q1.Into("Base", New TValue(_Cols.Base))
            ' The update date comes from the clock at insert time, not from the working record.
            Q1.Into("Fec_Actualizacion", New TValue(Now))
            If Q1.Execute = True Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Insert")
                _MsgError = Q1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function Modify() As Boolean
        Return True
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim Q1 As New TDelete(_Transaccion.Conexion)
            Q1.Table = "Eco_Articulo_Atributo_Detalle"
            ' Filters only on the attribute id, so every detail row of that attribute is deleted
            ' at once, not a single row.
            Q1.Where(New TField("Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Atributo_Id))
            If Q1.Execute = True Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Remove")
                _MsgError = Q1.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function

    Public Function Inserta_Descripcion(ByVal pListaDetalle As List(Of TRegEcoArticuloAtributoDetalle)) As Boolean

        Try
            ' An empty list returns True without touching the table. The first failure ends the
            ' loop, and this method does not undo rows already replaced for earlier entries. If
            ' two entries share attribute id 5, the second Remove deletes the row inserted for the
            ' first, leaving one row with the second entry's Valor.
            For Each Reg As TRegEcoArticuloAtributoDetalle In pListaDetalle
                ' The attribute id must be set before Remove, since Remove filters on it.
                _Cols.Articulo_Atributo_Id = Reg.Articulo_Atributo_Id
                If Remove() = True Then
                    _Cols.Id = Reg.Id
                    ' Inserted rows always get detail id 0, whatever the entry holds.
                    _Cols.Atributo_Detalle_Id = 0
                    _Cols.Valor = Reg.Valor
                    _Cols.Base = Reg.Base
                    If Insert() = False Then Throw New Exception(MSG_Error)
                Else
                    Throw New Exception(MSG_Error)
                End If
            Next
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Function ListaxArticuloAtributo() As List(Of TRegEcoArticuloAtributoDetalle)

        Try
            Dim Lista As New List(Of TRegEcoArticuloAtributoDetalle)
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            ' The key column is aliased as Id so the row mapping below can read it by that name.
            Q1.Selected(New TField("A", "Articulo_Atributo_Detalle_Id", "Id"))
            Q1.Selected(New TField("A", "Atributo_Detalle_Id"))
            Q1.Selected(New TField("A", "Valor"))
            Q1.Selected(New TField("A", "Base"))

            Q1.From(New TFrom("Eco_Articulo_Atributo_Detalle", "A", True))

            ' Reads the attribute id from the working record, so Col.Articulo_Atributo_Id must be
            ' set before the call.
            Q1.Where(New TField("Articulo_Atributo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Atributo_Id))
            If Q1.Open = True Then
                ' With no matching rows the list stays empty, so an empty list means no details,
                ' while Nothing means the query failed.
                If Q1.Data.Rows.Count > 0 Then
                    Lista = (From DataRow In Q1.Data.Rows
                    Select New TRegEcoArticuloAtributoDetalle() With {.Id = DataRow("Id"),
                                                                     .Atributo_Detalle_Id = DataRow("Atributo_Detalle_Id"),
                                                                     .Valor = DataRow("Valor"),
                                                                     .Base = DataRow("Base")}).ToList
                End If
                Return Lista
            Else
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ListaxArticuloAtributo")
                _MsgError = Q1.MSG_Error
                Return Nothing
            End If


        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

#Region "Fase de Carga"
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    Protected Overrides Sub Record_Load()

    End Sub

#End Region

End Class
