' Reads the attributes of one article from the database for one company. Lista_Articulo builds a
' TQuery over Eco_Articulo_Atributo (alias A) and Eco_Atributo (alias B), filters it by company
' and article, and maps each row into a TRegEcoArticuloAtributo. On failure, the message is logged
' through MENSAJES and also kept in _MsgError. The inherited insert, modify, remove, list and load
' members are overridden with bodies that run no query.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Xml.Serialization

Public Class TEcoArticuloAtributo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Constructor"
    Private _Cols As TRegEcoArticuloAtributo
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegEcoArticuloAtributo()
    End Sub

#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' Each of these overrides returns True without running a query, so callers get success
    ''' whatever the table holds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return True
    End Function
    Public Overrides Function Modify() As Boolean
        Return True
    End Function
    Public Overrides Function Remove() As Boolean
        Return True
    End Function
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True
    End Function
#End Region

#Region "Metodos Generador"

    ''' <summary>
    ''' Lists the attributes of Param.Articulo within Param.Empresa, each with the type and name
    ''' from Eco_Atributo. Returns an empty list when no rows match, and Nothing when the query
    ''' fails, with the message kept in _MsgError.
    ''' </summary>
    Public Function Lista_Articulo(ByVal Param As ParamFilter) As List(Of TRegEcoArticuloAtributo)

        Try
            Dim Lista As New List(Of TRegEcoArticuloAtributo)
            ' The query runs on the connection of _Transaccion, not directly on the pConexion
            ' given to the constructor.
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Articulo_Atributo_Id", "Id"))
            Q1.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            Q1.Selected(New TField("A", "Variacion", "Variacion"))
            Q1.Selected(New TField("A", "Representar_Imagen", "Imagen"))
            Q1.Selected(New TField("B", "Tipo", "Tipo"))
            Q1.Selected(New TField("B", "Nombre", "NombreAtributo"))

            Q1.From(New TFrom("Eco_Articulo_Atributo", "A", True))
            Q1.From(New TFrom("Eco_Atributo", "B", True))

            ' Company and article are passed as TValue parameters, so both filters apply to
            ' columns of table A only.
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            ' This filter compares a field with a field rather than with a value, which links each
            ' A row to its matching B row; without it, every article attribute would pair with
            ' every attribute.
            Q1.Where(New TField("A", "Atributo_Id"), OperadoresFiltros.Igual, New TField("B", "Atributo_Id"))

            If (Q1.Open = True) Then
                If (Q1.Data.Rows.Count > 0) Then
                    ' Columns are read by the aliases given in Selected (Id, AtributoId, Imagen,
                    ' NombreAtributo), so renaming an alias means changing it here too.
                    Lista = (From DataRow In Q1.Data.Rows
                    Select New TRegEcoArticuloAtributo With {.Id = DataRow("Id"),
                                                             .Atributo_Id = DataRow("AtributoId"),
                                                             .Variacion = DataRow("Variacion"),
                                                             .Representa_Imagen = DataRow("Imagen"),
                                                             .Tipo_Atributo = DataRow("Tipo"),
                                                             .Atributo_Nombre = DataRow("NombreAtributo")
                                                            }).ToList()
                End If
                Return Lista
            Else
                ' The label "Lista" marks the logged message as coming from this query failure.
                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Lista")
                _MsgError = Q1.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            ' Unlike the query-failure branch, exceptions are logged with ex.Source as the label.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

#Region "Fase de Carga"
    ''' <summary>
    ''' Returns 0, so no identity value is generated for this table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' The empty body leaves record loading as a no-op.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

#End Region
End Class
